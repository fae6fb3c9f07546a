Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor
Imports VTPatternEngine110
Imports VelnoMex
Imports VTGraphs110
Imports VTVotingEngine110

Partial Public Class CChart
    Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

#Region "Debug Area"
    ''' <summary>
    ''' Draws an X across each chart area through RenderLine so area bounds and scales can be
    ''' checked. The first diagonal uses lColor0 and may run past its endpoints; the second uses
    ''' lColor1. Price, volume and dates span lTBOLeft - 0.5 to lTBORight + 0.5 so the outer bars
    ''' are covered whole; the other areas use 0 to 1 in X.
    ''' </summary>
    Private Sub DebugAreas(ByVal lTBOLeft As Integer, _
                           ByVal lTBORight As Integer, _
                           ByVal fMin As Single, _
                           ByVal fMax As Single, _
                           ByVal fMaxVolume As Single)
        Dim lColor0 As Integer, lColor1 As Integer
        ' QBColor(0) is 0, so lColor0 equals mlEXITCOLOR. lColor1 adds QBColor(1)'s bits so the
        ' two diagonals differ.
        lColor0 = QBColor(0) Or mlEXITCOLOR
        lColor1 = QBColor(1) Or mlEXITCOLOR
        'Price area
        RenderLine(enuChartArea.enuChartAreaPrice, _
                   lTBOLeft - 0.5F, fMin, _
                   lTBORight + 0.5F, fMax, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaPrice, _
                   lTBOLeft - 0.5F, fMax, _
                   lTBORight + 0.5F, fMin, _
                   lColor1)


        'FibreST area
        RenderLine(enuChartArea.enuChartAreaFibST, _
                   0F, fMin, 1F, fMax, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaFibST, _
                   0F, fMax, 1F, fMin, _
                   lColor1)

        'FibreMT area
        RenderLine(enuChartArea.enuChartAreaFibMT, _
                   0F, fMin, 1F, fMax, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaFibMT, _
                   0F, fMax, 1F, fMin, _
                   lColor1)

        'FibreLT area
        RenderLine(enuChartArea.enuChartAreaFibLT, _
                   0F, fMin, 1F, fMax, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaFibLT, _
                   0F, fMax, 1F, fMin, _
                   lColor1)

        'PriceScale area
        RenderLine(enuChartArea.enuChartAreaPriceScale, _
                   0F, fMin, 1F, fMax, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaPriceScale, _
                   0F, fMax, 1F, fMin, _
                   lColor1)

        'Stops area
        RenderLine(enuChartArea.enuChartAreaStops, _
                   0F, fMin, 1F, fMax, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaStops, _
                   0F, fMax, 1F, fMin, _
                   lColor1)

        'Volume area
        RenderLine(enuChartArea.enuChartAreaVolume, _
                   lTBOLeft - 0.5F, 0F, _
                   lTBORight + 0.5F, fMaxVolume, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaVolume, _
                   lTBOLeft - 0.5F, fMaxVolume, _
                   lTBORight + 0.5F, 0F, _
                   lColor1)

        'VolumeScale area
        RenderLine(enuChartArea.enuChartAreaVolumeScale, _
                   0F, 0F, 1F, fMaxVolume, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaVolumeScale, _
                   0F, fMaxVolume, 1F, 0F, _
                   lColor1)

        'Date area
        RenderLine(enuChartArea.enuChartAreaDates, _
                   lTBOLeft - 0.5F, 0F, _
                   lTBORight + 0.5F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X ******, Start X
        RenderLine(enuChartArea.enuChartAreaDates, _
                   lTBOLeft - 0.5F, 1F, _
                   lTBORight + 0.5F, 0F, _
                   lColor1)

        'Title area
        RenderLine(enuChartArea.enuChartAreaTitle, _
                   0F, 0F, 1F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X* ****, Start X
        RenderLine(enuChartArea.enuChartAreaTitle, _
                   0F, 1F, 1F, 0F, _
                   lColor1)

        'Title Pure area
        RenderLine(enuChartArea.enuChartAreaTitlePure, _
                   0F, 0F, 1F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X* ****, Start X
        RenderLine(enuChartArea.enuChartAreaTitlePure, _
                   0F, 1F, 1F, 0F, _
                   lColor1)

        'Minimize control area
        RenderLine(enuChartArea.enuChartAreaControlsMinimize, _
                   0F, 0F, 1F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X* ****, Start X
        RenderLine(enuChartArea.enuChartAreaControlsMinimize, _
                   0F, 1F, 1F, 0F, _
                   lColor1)

        'Restore control area
        RenderLine(enuChartArea.enuChartAreaControlsRestore, _
                   0F, 0F, 1F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X* ****, Start X
        RenderLine(enuChartArea.enuChartAreaControlsRestore, _
                   0F, 1F, 1F, 0F, _
                   lColor1)

        'Maximize control area
        RenderLine(enuChartArea.enuChartAreaControlsMaximize, _
                   0F, 0F, 1F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X* ****, Start X
        RenderLine(enuChartArea.enuChartAreaControlsMaximize, _
                   0F, 1F, 1F, 0F, _
                   lColor1)

        'Close control area
        RenderLine(enuChartArea.enuChartAreaControlsClose, _
                   0F, 0F, 1F, 1F, _
                   lColor0, _
                   False, enuLineFlags.Line)
        '   End X* ****, Start X
        RenderLine(enuChartArea.enuChartAreaControlsClose, _
                   0F, 1F, 1F, 0F, _
                   lColor1)
    End Sub
#End Region

    ''' <summary>
    ''' Converts nPixels device units at fCalculationPoint into a user X distance. The point matters
    ''' on a log scale, where the same pixel count covers different user distances. Example: a
    ''' linear scale with 10 device units per bar and nPixels = 5 returns 0.5.
    ''' </summary>
    Private Function PixelOffsetX(ByVal nArea As enuChartArea, _
                                  ByVal nPixels As Integer, _
                                  ByVal fCalculationPoint As Single) As Single

        Dim fOriginDevX As Single, fOriginDevY As Single
        'Get the device coordinates of the calculation point so that we have a "zero point" reference.
        CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, _
                                  matScales(nArea).tDevScale, False, _
                                  fCalculationPoint, 0, _
                                  fOriginDevX, fOriginDevY)

        Dim fWidthUserX As Single, fWidthUserY As Single
        'Convert the offset device point back to user coordinates
        CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, _
                                  matScales(nArea).tUserScale, matScales(nArea).bLogScale, _
                                  fOriginDevX + nPixels, 0, _
                                  fWidthUserX, fWidthUserY)


        ' The result is a signed distance, not a position.
        PixelOffsetX = fWidthUserX - fCalculationPoint

    End Function

    ''' <summary>
    ''' Y counterpart of PixelOffsetX; the sign of the result follows the area's device Y direction.
    ''' </summary>
    Private Function PixelOffsetY(ByVal nArea As enuChartArea, _
                                  ByVal nPixels As Integer, _
                                  ByVal fCalculationPoint As Single) As Single

        Dim fOriginDevX As Single, fOriginDevY As Single
        'Get the device coordinates of the calculation point so that we have a "zero point" reference.
        CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, _
                                  matScales(nArea).tDevScale, False, _
                                  0, fCalculationPoint, _
                                  fOriginDevX, fOriginDevY)

        Dim fWidthUserX As Single, fWidthUserY As Single
        'Convert the offset device point back to user coordinates
        CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, _
                                  matScales(nArea).tUserScale, matScales(nArea).bLogScale, _
                                  0, fOriginDevY + nPixels, _
                                  fWidthUserX, fWidthUserY)


        PixelOffsetY = fWidthUserY - fCalculationPoint

    End Function
    ''' <summary>
    ''' Paints the chart background, the zone background colours and the dividers between areas.
    ''' With bLastbar, only the bar at lEndTBO gets its background redone; otherwise records 0 to
    ''' lNumRec - 1 do.
    ''' </summary>
    Private Sub DrawDividers(ByVal fX As Single, ByVal fY As Single, _
                             ByVal fWidth As Single, ByVal fHeight As Single, _
                             ByVal lEndTBO As Integer, ByVal lNumRec As Integer, _
                             ByVal bLastbar As Boolean, _
                             ByRef alTBO() As Integer)
        Dim yC0 As Single, yC1 As Single, _
            yV0 As Single, yV1 As Single, yHeight As Single
        Dim x As enuPCDChartZone

        Dim lStart As Integer, lEnd As Integer

        If fHeight < 0 Then Exit Sub

        'Static Lines
        yC1 = matScales(enuPCDChartZone.enuChartZoneVolumePlot).tDevScale.fOriginY + matScales(enuPCDChartZone.enuChartZoneVolumePlot).tDevScale.fHeight
        yHeight = matScales(enuPCDChartZone.enuChartZoneVolumePlot).tDevScale.fHeight
        If bLastbar Then
            lEnd = moDP.FindRecordByTBO(lEndTBO)
            lStart = lEnd
            ' A negative index stops the routine before anything is painted.
            If lEnd < 0 Or lEnd > lNumRec Then Exit Sub
        Else
            lStart = 0
            lEnd = lNumRec - 1
        End If

        'Minimized window
        If mnWindowState = FormWindowState.Minimized Then
            ' Minimized charts get only a filled, outlined title strip; nothing else is drawn.
            moPicture.Line(BoxType.Filled, fX, matScales(enuChartArea.enuChartAreaTitle).tDevScale.fOriginY, _
                            fX + matScales(enuChartArea.enuChartAreaTitle).tDevScale.fWidth, matScales(enuChartArea.enuChartAreaTitle).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaTitle).tDevScale.fHeight, _
                            mlColorBackground)

            moPicture.Line(BoxType.OutlineBox, fX, matScales(enuChartArea.enuChartAreaTitle).tDevScale.fOriginY, _
                            fX + matScales(enuChartArea.enuChartAreaTitle).tDevScale.fWidth, matScales(enuChartArea.enuChartAreaTitle).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaTitle).tDevScale.fHeight, _
                           mlEXITCOLOR)
            Exit Sub
        End If

        ' Fill the whole chart first so the zone colours and dividers below are drawn over it.
        moPicture.Line(BoxType.Filled, _
                       fX, fY, _
                       fX + fWidth, fY + fHeight, _
                       mlColorBackground)
        ' Only the non-API path gets the outline box.
        If moPicture.API = False Then
            moPicture.Line(BoxType.OutlineBox, fX, fY, _
                           fX + fWidth, fY + fHeight, mlEXITCOLOR)
        End If


        'Draw price backgrounds
        DrawBackgroundColors(enuPCDChartZone.enuChartZonePricePlot, lStart, lEnd, alTBO)

        'Draw caption dividers
        If matScales(enuChartArea.enuChartAreaZMin).tDevScale.fWidth < 65 Or _
            matScales(enuChartArea.enuChartAreaZMin).tDevScale.fHeight < 75 Then Exit Sub

        ' Charts under 65 by 75 device units have already stopped after the fill and price
        ' backgrounds. Everything from here down needs at least that size.
        If mbTitlebarVisible Then
            yV0 = fY - matScales(enuChartArea.enuChartAreaTitle).tDevScale.fHeight
            moPicture.Line(enuLineType.Divider, fX, yV0, _
                           fX + fWidth, yV0, _
                           mlColorDivider)
        End If
        'Draw volume backgrounds
        If mbVolumeVisible And mbShowVolumeData Then
            ' Volume backgrounds need both the volume zone and its data to be shown.
            DrawBackgroundColors(enuPCDChartZone.enuChartZoneVolumePlot, lStart, lEnd, alTBO)
            'Draw the Volume lines
            moPicture.Line(enuLineType.Divider, fX, yC1 - 1, _
                           fX + fWidth, yC1 - 1, _
                           mlColorDivider)
        End If

        If mbSignalsVisible Then
            yV1 = matScales(enuChartArea.enuChartAreaSignals).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaSignals).tDevScale.fHeight
            moPicture.Line(enuLineType.Divider, fX, yV1, _
                           fX + fWidth, yV1, _
                           mlColorDivider)
        End If
        'Check and draw each plot's background color(s) - Plot coordinate space
        For x = enuPCDChartZone.enuChartZonePlot1 To enuPCDChartZone.enuChartZonePlot16
            ' Each of Plot1 to Plot16 is checked; hidden plots get neither colours nor a divider.
            If matPlotInfo(x).bVisible Then
                DrawBackgroundColors(x, lStart, lEnd, alTBO)
                yC0 = matScales(x).tDevScale.fOriginY + matScales(x).tDevScale.fHeight
                moPicture.Line(enuLineType.Divider, fX, yC0, _
                               fX + fWidth, yC0, _
                               mlColorDivider)
            End If
        Next x

        'Dividers and box around the caption for the scale
        yC0 = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight
        If mbScaleAtLeft Then
            ' With the scale at left, the divider spans the price area. Otherwise it runs from fX
            ' to FibonacciWidth pixels left of the FibST ruler, leaving the ruler column clear.
            moPicture.Line(enuLineType.Divider, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, yC0, _
                                      matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, yC0, _
                                      mlColorDivider)
        Else
            moPicture.Line(enuLineType.Divider, fX, yC0, _
                           matScales(enuChartArea.enuChartAreaFibST).tDevScale.fOriginX - FibonacciWidth * mfOnePixelSizeX, yC0, _
                           mlColorDivider)

        End If

        ' Draw divider line between scale and chart
        yC0 = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + matScales(enuChartArea.enuChartAreaDates).tDevScale.fHeight
        ' This divider sits below the dates area and spans the full ZMin width.
        moPicture.Line(enuLineType.Divider, fX, yC0, _
                       fX + matScales(enuChartArea.enuChartAreaZMin).tDevScale.fWidth, yC0, _
                       mlColorDivider)

        'Draw divider line between Big and Small Rulers on Fibonacci
        'always on the right side of the Big Ruler regardless of how many Big Rulers are present
        yC0 = matScales(enuChartArea.enuChartAreaFibST).tDevScale.fOriginX + TIIf(mbScaleAtLeft, matScales(enuChartArea.enuChartAreaFibST).tDevScale.fWidth, 0F)

        yV0 = fY - matScales(enuChartArea.enuChartAreaTitle).tDevScale.fHeight - matScales(enuChartArea.enuChartAreaSignalsTitle).tDevScale.fHeight

        ' yC0 holds an X here: the FibST ruler's left edge, or its right edge when the scale is at
        ' left. The line runs from yV0, above the title and signals title, down to the chart
        ' bottom.
        moPicture.Line(enuLineType.Divider, yC0, _
                       yV0, yC0, fY + fHeight, mlColorDivider)


        If mbScaleAtLeft Then
            ' With the scale at left, a second vertical divider marks the left edge of ScaleRight.
            yC0 = matScales(enuChartArea.enuChartAreaScaleRight).tDevScale.fOriginX
            moPicture.Line(enuLineType.Divider, yC0, _
                       yV0, yC0, fY + fHeight, mlColorDivider)
        End If

        yC0 = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight
        yC1 = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY


        'Draw right hand divider.
        'Occasionally there are Fib time lines (RF fan) at the far right
        'of the screen which are too visible in the absence of a divider

        '  Had to change the scale margin from 5% to 5 pixels.
        If mfRightMargin > 5 * mfOnePixelSizeX Then
            ' A right margin wider than 5 pixels puts a divider at the price area's right edge.
            ' Otherwise it goes at the first enabled term, checked short, intermediate, then long.
            ' With none enabled, no right divider is drawn.
            yC0 = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth
            moPicture.Line(enuLineType.Divider, yC0, yV0, yC0, fY + fHeight, mlColorDivider)
        'if fibMT is active
        ElseIf goPatternMgr.FibonacciEnabled(enuTerm.enuTermShort) Then
            yC0 = matScales(enuChartArea.enuChartAreaFibMT).tDevScale.fOriginX
            moPicture.Line(enuLineType.Divider, yC0, fY + fHeight, yC0, yV0, mlColorDivider)
        'if fibLT is active
        ElseIf goPatternMgr.FibonacciEnabled(enuTerm.enuTermMedium) Then
            yC0 = matScales(enuChartArea.enuChartAreaFibLT).tDevScale.fOriginX
            moPicture.Line(enuLineType.Divider, yC0, fY + fHeight, yC0, yV0, mlColorDivider)
        'if fibBT is active
        ElseIf goPatternMgr.FibonacciEnabled(enuTerm.enuTermLong) Then
            yC0 = matScales(enuChartArea.enuChartAreaFibBT).tDevScale.fOriginX
            moPicture.Line(enuLineType.Divider, yC0, fY + fHeight, yC0, yV0, mlColorDivider)
        End If
    End Sub

    ''' <summary>
    ''' Fills a full-height band behind each bar of a zone in that bar's template background colour.
    ''' X positions always come from the price area, so every zone lines up with the price bars.
    ''' alTBO must cover lStartRec to lEndRec.
    ''' </summary>
    Private Sub DrawBackgroundColors(ByVal nChartZone As enuPCDChartZone, _
                                     ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                     ByRef alTBO() As Integer)
        Dim alColors() As Integer
        Dim fX0 As Single, fX1 As Single, fY0 As Single, _
            fColorHeight As Single, fColorX As Single, fColorWidth As Single, fColorY As Single

        Dim lColor As Integer, lTemp2 As Integer

        'Get boundaries over which we'll draw
        fY0 = matScales(nChartZone).tDevScale.fOriginY + matScales(nChartZone).tDevScale.fHeight
        fColorHeight = matScales(nChartZone).tDevScale.fHeight
        fColorX = matScales(nChartZone).tDevScale.fOriginX
        fColorWidth = matScales(nChartZone).tDevScale.fWidth

        ' When the template gives no background array for this zone, nothing is drawn.
        If moTemplate.GetColorArray(moDP, nChartZone, _
                                    "Background", _
                                    lStartRec, _
                                    lEndRec, _
                                    alColors) _
        Then 'get it
            For lTemp2 = lStartRec To lEndRec
                ' Bars outside mlTBOLeftDate to mlTBORightDate are skipped.
                If alTBO(lTemp2) <= mlTBORightDate And _
                    alTBO(lTemp2) >= mlTBOLeftDate Then
                    ' -1 marks a bar with no background colour.
                    If (alColors(lTemp2) <> -1) Then
                        If moPicture.API = False Then
                            lColor = CUtility.ReverseColor(alColors(lTemp2)) And &HFFFFFF
                            ' Non-API output gets the 24-bit colour plus an alpha taken from the
                            ' template opacity. Example: Opaqueness 0.5 gives CByte(127.5) = 128.
                            ' API output keeps the reversed colour unchanged.
                            lColor = Color.FromArgb(CByte(255 * moTemplate.Opaqueness), Color.FromArgb(lColor)).ToArgb()
                        Else
                            lColor = CUtility.ReverseColor(alColors(lTemp2))
                        End If

                        'get the devices X coordinate
                        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                                           alTBO(lTemp2) - 0.5F, 0, _
                                           fX0, fColorY)
                        'Get the next devices X coordinate
                        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                                           alTBO(lTemp2) + 0.5F, 0, _
                                           fX1, fColorY)


                        ' Stops at the first bar whose right edge passes the zone's right edge,
                        ' and later records are not checked. Records must therefore come in rising
                        ' TBO order.
                        If fX1 > fColorX + fColorWidth Then Exit For

                        ' From fY0 = origin + height back by fColorHeight to the origin, which is
                        ' the whole zone height.
                        moPicture.Line(BoxType.Filled, fX0, fY0, _
                                       fX1, fY0 - fColorHeight, lColor)
                    End If
                End If
            Next lTemp2
        End If
    End Sub

    ''' <summary>
    ''' Fills the band between the first two graphs of each cloud indicator, one bar wide per TBO,
    ''' including bars after the last record.
    ''' </summary>
    Private Sub DrawClouds(ByVal fX As Single, ByVal fY As Single, _
                           ByVal fWidth As Single, ByVal fHeight As Single, _
                           ByVal lEndTBO As Integer, ByVal lNumRec As Integer)
        Dim lBar As Integer, lTop1 As Integer, _
            fX0 As Single, fX1 As Single, fY0_1 As Single, _
            fY1_1 As Single, lColor As Integer
        Dim lColor2 As Integer
        Dim fTop1 As Single, fBottom1 As Single
        Dim bDone As Boolean
        Dim nChartZone As enuPCDChartZone
        Dim oPlot1 As IOTGraph, oplot2 As IOTGraph
        Dim oSysPlot As CSystemPlot, oStudyPlot1 As CSystemPlotObj, oStudyPlot2 As CSystemPlotObj
        Dim oPlottable As IZalviRo
        Dim bLoc1 As Boolean, bLoc2 As Boolean
        Dim tBar As Single
        Dim mlNumRec As Integer

        nChartZone = enuPCDChartZone.enuChartZonePricePlot

        If goGlobals.Mode = enuMode.GAME_MODE OrElse
                goGlobals.Mode = enuMode.SIMULATION_MODE Then
            ' Game and practice modes show bars only up to the current game time, so the record
            ' count is cut to that bar's index plus one. A result of -1 gives 0, and nothing is
            ' drawn.
            lNumRec = moDP.FindRecordByDate(goGlobals.OT_Now) + 1
            If lNumRec <= 0 Then Exit Sub
        End If

        ' Only plottables of plot 1 get clouds; with no collection there is nothing to draw.
        If matPlotInfo(1).colPlottable Is Nothing Then Exit Sub

        '  Now draw the clouds for each plot
        For Each oPlottable In matPlotInfo(1).colPlottable
            ' Plottables that are not CPlottableBase always qualify; CPlottableBase ones qualify
            ' only when DisplayCaption is True.
            If Not (TypeOf oPlottable Is CPlottableBase) OrElse DirectCast(oPlottable, CPlottableBase).DisplayCaption Then
                ' Only cloud indicators with at least four lines qualify. Graphs 1 and 2 of the
                ' parent give the two bounds.
                If oPlottable.Cloud AndAlso oPlottable.NumLines > 3 Then
                    'So far so good
                    '  First, get our colors and then our study plot objects
                    lColor = oPlottable.LineColor(2)
                    lColor2 = oPlottable.LineColor(3)
                    oSysPlot = oPlottable.Parent
                    oPlot1 = oSysPlot.GetGraph(1)
                    oplot2 = oSysPlot.GetGraph(2)
                    If Not oPlot1 Is Nothing AndAlso TypeOf oPlot1 Is CSystemPlotObj AndAlso _
                       Not oplot2 Is Nothing AndAlso TypeOf oplot2 Is CSystemPlotObj _
                    Then
                        '  Good, get our study plot objects so we can get our data
                        oStudyPlot1 = oPlot1
                        oStudyPlot2 = oplot2
                        lBar = 0
                        mlNumRec = lNumRec - 1
                        lTop1 = lBar
                        bDone = False
                        ' The loop walks records from 0, then keeps going one TBO at a time past
                        ' the last record. This projects the cloud beyond the data for as long as
                        ' both study plots still return values. It ends only once bDone is set and
                        ' either value is missing.
                        Do
                            If (goGlobals.Mode = enuMode.GAME_MODE OrElse goGlobals.Mode = enuMode.SIMULATION_MODE) Then
                                ' In game and practice modes the projection stops Clouds_Length
                                ' bars after the last shown record. Example: last index 99 and a
                                ' length of 26 stop once lTop1 exceeds 125.
                                If (lTop1 > (mlNumRec + oPlottable.ParameterValue(enuParameterType.enuClouds_Length))) Then Exit Do
                            End If
                            'Default to a flat line... but continue
                            '   This will resolve the bug of how clouds are not drawn in display
                            '   when a bar is 'partial'
                            If lTop1 > mlNumRec Then
                                'Default to a flat line after the last data bar and until the last
                                '   row of the display 
                                tBar = tBar + 1
                                ' Past the last record, tBar is the previous TBO plus 1 and both
                                ' flags are cleared. The loop therefore stops here unless
                                ' GetLineValue below reports values for this index.
                                bDone = True : bLoc1 = False : bLoc2 = False
                            Else
                                tBar = moDP.TBO(lTop1)
                                'Okay... worth getting both values, then
                                bLoc1 = True : bLoc2 = True
                            End If
                            'Sure is and is within our display, get both values
                            If tBar >= mlTBOLeftDate Then
                                ' Values are requested even when lTop1 is beyond mlNumRec; the
                                ' study plots decide whether a projected value exists.
                                bLoc1 = oStudyPlot1.GetLineValue(lTop1, tBar, fTop1)
                                bLoc2 = oStudyPlot2.GetLineValue(lTop1, tBar, fBottom1)

                                If bLoc1 Then
                                    If bLoc2 Then
                                        'Implied by 'them' that there is data... get the coordinates

                                        'get the devices X coordinate
                                        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                                                           tBar - 0.5F, fTop1, _
                                                           fX0, fY0_1)


                                        'Get the next left devices X coordinate
                                        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                                                           tBar + 0.5F, fBottom1, _
                                                           fX1, fY1_1) 'The 1st line really is the 1st


                                        ' Clamp both Ys into the price-bar zone so a cloud far
                                        ' outside the price range fills only up to the zone edge.
                                        With matScales(nChartZone)
                                            If fY0_1 > .tDevScale.fOriginY Then fY0_1 = .tDevScale.fOriginY
                                            If fY1_1 > .tDevScale.fOriginY Then fY1_1 = .tDevScale.fOriginY
                                            If fY0_1 < .tDevScale.fOriginY + .tDevScale.fHeight Then fY0_1 = .tDevScale.fOriginY + .tDevScale.fHeight
                                            If fY1_1 < .tDevScale.fOriginY + .tDevScale.fHeight Then fY1_1 = .tDevScale.fOriginY + .tDevScale.fHeight

                                        End With
                                    End If 'bLoc2
                                End If 'bLoc1
                                ' Bars whose left edge starts past the zone's right edge are not
                                ' drawn, but the loop goes on and ends by its own rule.
                                If fX0 < (matScales(nChartZone).tDevScale.fOriginX + matScales(nChartZone).tDevScale.fWidth) Then
                                    ' The fill colour depends on which line's device Y is smaller:
                                    ' LineColor(2) in one order, LineColor(3) in the other. Equal
                                    ' Ys draw nothing.
                                    If (fY0_1 < fY1_1) Then
                                        moPicture.Line(BoxType.Filled, fX0, fY0_1, fX1, fY1_1, lColor)
                                    ElseIf (fY0_1 > fY1_1) Then
                                        moPicture.Line(BoxType.Filled, fX0, fY0_1, fX1, fY1_1, lColor2)
                                    End If
                                End If
                            End If

                            lTop1 = lTop1 + 1
                        Loop While bDone = False OrElse (bLoc1 AndAlso bLoc2)

                    End If 'plot1 AndAlso plot 2 u/d
                End If 'Cloud Indicator
            End If
        Next oPlottable

    End Sub


    ''' <summary>
    ''' Draws dashed vertical marks over the bars of dStart and dEnd, plus a dashed band along the
    ''' top and bottom edges of the price area between them. fBarWidth is in TBO units on each side
    ''' of the bar centre.
    ''' </summary>
    Private Sub DrawTestIntervalMarks(ByVal dStart As Date, _
                                      ByVal dEnd As Date, _
                                      ByVal lEndTBO As Integer, _
                                      ByRef alTBO() As Integer, _
                                      ByVal fBarWidth As Single)

        Dim fX As Single, fY As Single, fXLeftStart As Single, fXRightStart As Single, _
            fXLeftEnd As Single, fXRightEnd As Single, _
            fY0 As Single, fY1 As Single, fY2 As Single

        Dim idx As Integer, lTBO As Integer

        If mbBacktestMarksVisible = False AndAlso mbForwardTestMarksVisible = False Then Exit Sub
        'The y axis does not cover the Divider line, so fudge it up one.
        fY0 = Fix(matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + 0.5F)
        ' Fix(v + 0.5) rounds a non-negative Y to the nearest whole unit, as for fY0. Example:
        ' 120.6 becomes 121.
        fY2 = Fix(matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + _
            matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + 0.5F)

        'Case 1: They are both in view
        'Case 2: They are both out of view down current page.
        'Case 3: They are both out of view up current page.
        'Case 4: One is in view and the other is in either direction in the bar

        'Three steps to do both start and end:
        '   1) input the time in the DP.
        '   2) convert this time to TBO format
        '   3) check to see if this time is in the viewable area of the graph. If so draw line.
        idx = moDP.FindRecordByDate(dEnd)
        ' A missing end date stops the whole routine, so the start mark is not drawn either.
        If idx = -1 Then Exit Sub
        If idx >= 0 And idx < moDP.NumRec Then
            lTBO = alTBO(idx)
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                              lTBO - fBarWidth, 0, _
                              fXLeftEnd, fY1)
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                          lTBO + fBarWidth, 0, _
                          fXRightEnd, fY1)
            ' The band's right end is the left edge of the end bar, not its right edge.
            fXRightStart = fXLeftEnd
            'Draw this end line.
            If lTBO <= mlTBORightDate And lTBO > mlTBORightDate - mlNumRec Then
                ' One dashed line per device unit across the bar width.
                For fX = fXLeftEnd To fXRightEnd
                    DrawClipLine(fX, fY2 + 1, fX, fY0 + 1, mlColorBTMarks, enuChartArea.enuChartAreaZMin, enuLineStyle.enuLineStyleDash)
                Next fX
            End If
        End If

        idx = moDP.FindRecordByDate(dStart)
        If idx >= 0 And idx < moDP.NumRec Then
            lTBO = alTBO(idx)
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
               lTBO - fBarWidth, 0, _
               fXLeftEnd, fY1)
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, _
                          lTBO + fBarWidth, 0, _
                          fXRightEnd, fY1)
            ' When dStart has no record, fXLeftStart stays 0 and the clamp below raises it to the
            ' price area's left edge if that edge is above 0.
            fXLeftStart = fXLeftEnd
            'Draw this end line.
            If lTBO <= mlTBORightDate And lTBO > mlTBORightDate - mlNumRec Then
                For fX = fXLeftEnd To fXRightEnd
                    DrawClipLine(fX, fY2 + 1, fX, fY0 + 1, mlColorBTMarks, enuChartArea.enuChartAreaZMin, enuLineStyle.enuLineStyleDash)
                Next fX
            End If
        End If

        ' Clamp the band horizontally to the price area so an end outside the view still gives a
        ' band that stops at the view edge.
        If fXLeftStart < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX Then fXLeftStart = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX
        If fXRightStart > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + _
           matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth Then
            fXRightStart = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + _
            matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth
        End If

        'Draw the interval band along the fY2 edge

        For fY = fY2 + mfOnePixelSizeY To fY2 + 4 * mfOnePixelSizeY

            DrawClipLine(fXRightStart, fY, _
                         fXLeftStart, fY, _
                         mlColorBTMarks, _
                         enuChartArea.enuChartAreaZMin, _
                         enuLineStyle.enuLineStyleDash)

        Next fY

        'Draw the interval band along the fY0 edge


        For fY = fY0 - 4 * mfOnePixelSizeY To fY0 - mfOnePixelSizeY

            DrawClipLine(fXRightStart, fY, _
                         fXLeftStart, fY, _
                         mlColorBTMarks, _
                         enuChartArea.enuChartAreaZMin, _
                         enuLineStyle.enuLineStyleDash)

        Next fY

    End Sub

    ''' <summary>
    ''' Returns the title bar height in device units, never less than 14 pixels. Returns 0 when
    ''' there is no picture, or when a non-minimized chart is under mfSMALLESTWIDTH wide or 75 high.
    ''' With bDraw False the text is only measured.
    ''' </summary>
    Private Function DrawTitle(ByVal bDraw As Boolean) As Single
        Dim fFontH As Single
        Dim sTitle As String
        Dim bSmall As Boolean

        If moPicture Is Nothing Then GoTo ExitProc
        'validate the windowstate and the size, so that zoomed out windows have titles
        If mnWindowState <> FormWindowState.Minimized And _
           (matScales(enuChartArea.enuChartAreaZMin).tDevScale.fWidth < mfSMALLESTWIDTH Or _
            matScales(enuChartArea.enuChartAreaZMin).tDevScale.fHeight < 75) _
        Then GoTo ExitProc

        If moDP Is Nothing Then
            sTitle = " "
        Else
            bSmall = (matScales(enuChartArea.enuChartAreaZMin).tDevScale.fWidth < mfSMALLESTWIDTH)
            'Minimized window
            If mnWindowState = FormWindowState.Minimized Or bSmall Then
                ' Minimized or narrow charts show only the display symbol, padded with spaces.
                sTitle = " " & goGlobals.DisplaySymbol(moDP.Symbol) & " "
            Else
                sTitle = " " & GetTitle()
            End If
            If goGlobals.Mode = enuMode.GAME_MODE Then
                ' Game mode replaces the symbol with translated text, overriding both cases above.
                sTitle = " " & TL("Game Symbol")
            End If
        End If
        fFontH = moPicture.TextHeight(sTitle)
        ' The text goes in TitlePure at (0, 1), aligned top-left, and only when the title bar is
        ' shown.
        If bDraw And mbTitlebarVisible Then RenderText(enuChartArea.enuChartAreaTitlePure, sTitle, 0, 1, mlColorTitle, 0, 0, enuTextFormat.enuTextFormatTop + enuTextFormat.enuTextFormatLeft)

        ' Example: a 12-pixel font still yields 14 * mfOnePixelSizeY.
        DrawTitle = TIIf(fFontH >= 14 * mfOnePixelSizeY, fFontH, 14 * mfOnePixelSizeY)
ExitProc:
        Exit Function

    End Function 'DrawTitle

    ''' <summary>
    ''' Builds "Symbol - Name - Group (Period)". The name part is dropped when it equals the symbol
    ''' ignoring case, and in ServerGameMode it always does. Example: symbol ABC, name Abc, group G
    ''' and period Daily give "ABC - G (Daily)".
    ''' </summary>
    Public Function GetTitle() As String
        Dim sGroup As String, sSymbolName As String
        Dim sEL As String = String.Empty
        ' Only exceptions accepted by FilterNativeException are caught. They are logged, and the
        ' function then returns Nothing rather than an empty string.
        Try

            ' Both data objects are required; if either is missing, the title is empty.
            If moDP Is Nothing Or moRTData Is Nothing Then
                GetTitle = ""
                Exit Function
            End If

            sGroup = goGlobals.DisplayGroup(mtSymbolInfo.sGroup)
            'We will follow the server so in game boards always show the symbol name
            'if the symbol is an index then display the group not the components
            'use moRTData to check symbol type
            If moRTData.SymbolType = enuSymbolType.enuSymbolTypeIndex Then
                ' Index symbols are shown through DisplayGroup; all others through DisplaySymbol.
                sSymbolName = goGlobals.DisplayGroup(If(moRTData Is Nothing, moDP.Symbol, moRTData.Symbol))
            Else
                sSymbolName = goGlobals.DisplaySymbol(If(moRTData Is Nothing, moDP.Symbol, moRTData.Symbol))
            End If
            ' Charts should use same symbol/name logic in title as the watchlist
            ' (moRTData.Name instead of moDP.Name)
            If Not moRTData Is Nothing Then
                'Follow the server name convention for game boards
                Dim sName As String
                sName = If(goGlobals.ServerGameMode, sSymbolName, moRTData.Name)
                GetTitle = sSymbolName & _
                       TIIf(StrComp(sSymbolName, sName, CompareMethod.Text) = 0, "", " - " & sName) & _
                       " - " & sGroup & _
                       " (" & DirectCast(moDP.Period, CPeriod).DescriptionTL & ")"
            Else
                Dim sName As String
                sName = If(goGlobals.ServerGameMode, sSymbolName, DirectCast(moDP, CDP).Name)
                GetTitle = sSymbolName & _
                       TIIf(StrComp(sSymbolName, sName, CompareMethod.Text) = 0, "", " - " & sName) & _
                       " - " & sGroup & _
                       " (" & DirectCast(moDP.Period, CPeriod).DescriptionTL & ")"
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEL)
            'Put in MM Exception Filter
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEL, False)
        End Try
    End Function

    ''' <summary>
    ''' Draws the window buttons in the title bar, under the same size rule as DrawTitle.
    ''' </summary>
    Private Sub DrawControls()
        If mbTitlebarVisible = False Then Exit Sub
        If mnWindowState <> FormWindowState.Minimized And _
                     (matScales(enuChartArea.enuChartAreaZMin).tDevScale.fWidth < mfSMALLESTWIDTH Or _
                        matScales(enuChartArea.enuChartAreaZMin).tDevScale.fHeight < 75) Then Exit Sub

        Dim fControlSize As Single

        ' Buttons are square and 4 units shorter than the title bar; Abs allows a negative height.
        ' Example: a title height of -20 gives 16.
        fControlSize = Math.Abs(matScales(enuChartArea.enuChartAreaTitle).tDevScale.fHeight) - 4

        Dim fControlWidth As Single = fControlSize

        ' Each button draws only when it applies: minimize on the API path when not minimized,
        ' restore when not normal, maximize when not maximized. Close always draws.
        Call DrawControlMinimize(fControlWidth, fControlSize)
        Call DrawControlRestore(fControlWidth, fControlSize)
        Call DrawControlMaximize(fControlWidth, fControlSize)
        Call DrawControlClose(fControlWidth, fControlSize)
    End Sub

    Private Sub DrawControlMinimize(ByVal fControlWidth As Single, ByVal fControlHeight As Single)
        If (moPicture.API = True) AndAlso (mnWindowState <> FormWindowState.Minimized) Then
            Dim fX0 As Single = matScales(enuChartArea.enuChartAreaControlsMinimize).tDevScale.fOriginX

            Dim fX1 As Single = fX0 + fControlWidth

            ' The button's top sits fControlHeight + 2 above the area's Y origin; the other
            ' buttons use the same placement.
            Dim fY0 As Single = matScales(enuChartArea.enuChartAreaControlsMinimize).tDevScale.fOriginY - fControlHeight - 2

            Dim fY1 As Single = fY0 + fControlHeight

            ' fill with gray color
            moPicture.Line(BoxType.Filled, fX0, fY0, fX1, fY1, &HFF808080)

            ' draw outline border with exit color
            moPicture.Line(BoxType.OutlineBox, fX0, fY0, fX1, fY1, mlEXITCOLOR)

            ' draw minimize line with exit color
            moPicture.Line(enuLineType.Solid, fX0 + 2, fY1 - 2, fX1 - 2, fY1 - 2, mlEXITCOLOR)
        End If
    End Sub
    Private Sub DrawControlRestore(ByVal fControlWidth As Single, ByVal fControlHeight As Single)

        If (mnWindowState <> FormWindowState.Normal) Then

            Dim fX0 As Single = matScales(enuChartArea.enuChartAreaControlsRestore).tDevScale.fOriginX

            Dim fX1 As Single = fX0 + fControlWidth

            Dim fY0 As Single = matScales(enuChartArea.enuChartAreaControlsRestore).tDevScale.fOriginY - fControlHeight - 2

            Dim fY1 As Single = fY0 + fControlHeight

            ' fill with gray color
            moPicture.Line(BoxType.Filled, fX0, fY0, fX1, fY1, &HFF808080)

            ' draw outline border with exit color
            moPicture.Line(BoxType.OutlineBox, fX0, fY0, fX1, fY1, mlEXITCOLOR)

            ' draw semi thick border (restore box 1st layer) with light gray color
            moPicture.Line(BoxType.Filled, fX0 + 4, fY0 + 2, fX1 - 1, fY1 - 4, &HFFE0E0E0)

            ' draw 4 border lines with exit color to outline the light area completely (restore box 1st layer)
            moPicture.Line(enuLineType.Solid, fX1 - 1, fY0 + 2, fX1 - 1, fY1 - 4, mlEXITCOLOR)
            moPicture.Line(enuLineType.Solid, fX0 + 4, fY0 + 2, fX0 + 4, fY0 + 4, mlEXITCOLOR)
            moPicture.Line(enuLineType.Solid, fX1 - 3, fY1 - 4, fX1 - 1, fY1 - 4, mlEXITCOLOR)
            moPicture.Line(enuLineType.Solid, fX0 + 4, fY0 + 1, fX1 - 1, fY0 + 1, mlEXITCOLOR)

            ' draw semi thick border (restore box 2nd layer) with light gray color
            moPicture.Line(BoxType.Filled, fX0 + 2, fY0 + 4, fX1 - 3, fY1 - 2, &HFFE0E0E0)

            ' draw outline with exit color (restore box 2nd layer)
            moPicture.Line(BoxType.OutlineBox, fX0 + 2, fY0 + 4, fX1 - 3, fY1 - 2, mlEXITCOLOR)

            ' draw restore line with exit color
            moPicture.Line(enuLineType.Solid, fX0 + 2, fY0 + 3, fX1 - 3, fY0 + 3, mlEXITCOLOR)
        End If
    End Sub
    Private Sub DrawControlMaximize(ByVal fControlWidth As Single, ByVal fControlHeight As Single)
        If (mnWindowState <> FormWindowState.Maximized) Then
            Dim fX0 As Single = matScales(enuChartArea.enuChartAreaControlsMaximize).tDevScale.fOriginX

            Dim fX1 As Single = fX0 + fControlWidth

            Dim fY0 As Single = matScales(enuChartArea.enuChartAreaControlsMaximize).tDevScale.fOriginY - fControlHeight - 2

            Dim fY1 As Single = fY0 + fControlHeight

            ' fill with gray color
            moPicture.Line(BoxType.Filled, fX0, fY0, fX1, fY1, &HFF808080)

            ' draw outline border with exit color
            moPicture.Line(BoxType.OutlineBox, fX0, fY0, fX1, fY1, mlEXITCOLOR)

            ' draw maximize box with light gray color
            moPicture.Line(BoxType.Filled, fX0 + 2, fY0 + 2.5, fX1 - 2, fY1 - 2, &HFFE0E0E0)

            ' draw outline maximize box with exit color
            moPicture.Line(BoxType.OutlineBox, fX0 + 2, fY0 + 2.5, fX1 - 2, fY1 - 2, mlEXITCOLOR)

            ' draw maximize line with exit color
            moPicture.Line(enuLineType.Solid, fX0 + 2, fY0 + 1.5, fX1 - 2, fY0 + 1.5, mlEXITCOLOR)
        End If
    End Sub

    Private Sub DrawControlClose(ByVal fControlWidth As Single, ByVal fControlHeight As Single)
        Dim fX0 As Single = matScales(enuChartArea.enuChartAreaControlsClose).tDevScale.fOriginX

        Dim fX1 As Single = fX0 + fControlWidth

        Dim fY0 As Single = matScales(enuChartArea.enuChartAreaControlsClose).tDevScale.fOriginY - fControlHeight - 2

        Dim fY1 As Single = fY0 + fControlHeight

        ' fill with gray color
        moPicture.Line(BoxType.Filled, fX0, fY0, fX1, fY1, &HFF808080)

        ' draw outline border with exit color
        moPicture.Line(BoxType.OutlineBox, fX0, fY0, fX1, fY1, mlEXITCOLOR)

        ' draw close cross lines with exit color: left-top to right-bottom
        moPicture.Line(enuLineType.Solid, fX0, fY0, fX1, fY1, mlEXITCOLOR)

        ' draw close cross lines with exit color: left-bottom to right-top
        moPicture.Line(enuLineType.Solid, fX0, fY1, fX1, fY0, mlEXITCOLOR)
    End Sub
End Class
