#If TARGET <> "isajwp" Then
#If TARGET <> "demoisajwp" Then
#Region " x640 Imports "
Imports System.Runtime.InteropServices
Imports VTPatternEngine110
Imports VTGraphs110
Imports VTExchangeMgr110
Imports System.Math
Imports VTEditor110
Imports ZenveLor
Imports VTVotingEngine110
Imports VTProcess110
Imports VelnoMex
Imports VTIndicators110
Imports VTVBA110
Imports VTUIControls110
Imports System.ComponentModel
Imports System.Windows.Forms
#End Region
Partial Public Class CChart
    Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

#Region " RTStats Variables "

    Private Sub DrawRTStats(ByVal bHasData As Boolean)
        ' FTICE mode returns before the buffer is cleared, leaving the previous bid/ask buffer
        ' untouched.
        If goGlobals.Mode = enuMode.modeFTICE Then Exit Sub

        ' Clearing happens before the moRTData check, so a missing realtime object leaves an empty
        ' strip rather than stale text.
        moPicture.ClearBuffer(mlBidAskBuffer)
        moPicture.EnableBuffer(mlBidAskBuffer, True, 0)

        'CHECK: Make sure the RealTime object exists
        If moRTData Is Nothing Then Exit Sub

        Dim bShowBidAsk As Boolean
        Dim lEnum As enuChartArea = enuChartArea.enuChartAreaTemplate
        Dim fNextTextX As Single
        Dim fNextTBOY As Single
        Dim fWidth As Single
        Dim i As Integer
        Dim bShortButtons As Boolean
        Dim sBidAsk As String

        ' mbShortButtons is set by ShortButtons and picks the short or long template caption.
        bShortButtons = mbShortButtons
        '*****************************************************************************************
        '   Template Button
        '*****************************************************************************************
        If moTemplate.Custom Then
            sBidAsk = TIIf(bShortButtons, TL(" T: (custom)"), TL(" Template: (custom)"))
        ElseIf moTemplate.StrategyTemplate Then
            sBidAsk = TIIf(bShortButtons, TL(" T: (strategy)"), TL(" Template: (strategy)"))
        Else
            sBidAsk = TIIf(bShortButtons, TL(" T: %1", moTemplate.Name), TL(" Template: %1", moTemplate.Name))
        End If

        'only draw Template button if there is no other window on chart
        If bHasData AndAlso mbTemplateDropdownVisible AndAlso goGlobals.Mode <> enuMode.modeEdit Then
            ' The template button is drawn only when the template area's right edge is left of
            ' area 0's right edge.
            If matScales(lEnum).tDevScale.fOriginX + matScales(lEnum).tDevScale.fWidth < matScales(0).tDevScale.fOriginX + matScales(0).tDevScale.fWidth Then
                moPicture.Text(sBidAsk, (matScales(lEnum).tDevScale.fOriginX + (4 * mfOnePixelSizeX)), _
                                        matScales(lEnum).tDevScale.fOriginY + matScales(lEnum).tDevScale.fHeight + (1 * mfOnePixelSizeY), _
                                        matScales(lEnum).tDevScale.fWidth, System.Math.Abs(matScales(lEnum).tDevScale.fHeight), _
                                        mlColorRTStatsText, moFont, DT_LEFT)

                DrawButton(False, matScales(lEnum).tDevScale.fOriginX + 2, matScales(lEnum).tDevScale.fOriginY - 2, matScales(lEnum).tDevScale.fWidth - 4, _
                            matScales(lEnum).tDevScale.fHeight + 4, mlColorRTStatsBackground, True)
            End If
        End If

        ' If in Exp Mode or Edit Mode don't draw Bid/Ask in RTStats area
        If goGlobals.Mode = enuMode.modeStudy Or goGlobals.Mode = enuMode.modeEdit Then Exit Sub

        '*****************************************************************************************
        '   Bid/Ask
        '*****************************************************************************************
        lEnum = enuChartArea.enuChartAreaBidAsk
        bShowBidAsk = mbShowBidAsk

        If bShowBidAsk Then
            'get the absolute location for the first bid/ask string
            fNextTextX = matScales(lEnum).tDevScale.fOriginX
            'get the absolute location for the first bid/ask string
            fNextTBOY = matScales(lEnum).tDevScale.fOriginY + matScales(lEnum).tDevScale.fHeight

            'go thru all the RT variables and create a large string
            sBidAsk = String.Empty
            For i = 0 To mnNumRTFields - 1
                ' This first pass only measures the full-length text to choose between compact and
                ' full fields.
                sBidAsk = sBidAsk & moRTData.GetRTStatisticEx(manRTFields(i), mnPeriodicity, mnCompression, False)
            Next

            'check to see if the string is too long
            If (moPicture.TextWidth(sBidAsk) + (mnNumRTFields * 10) * mfOnePixelSizeX) > matScales(lEnum).tDevScale.fWidth Then
                ' Switching to compact uses a 10-pixel gap per field, and switching back uses a
                ' 15-pixel gap. A width between the two limits keeps the current mode, so the
                ' strip does not flip on every redraw.
                mbCompactRTStats = True
            ElseIf mbCompactRTStats And moPicture.TextWidth(sBidAsk) + (mnNumRTFields * 15) * mfOnePixelSizeX < matScales(lEnum).tDevScale.fOriginX + matScales(lEnum).tDevScale.fWidth Then
                mbCompactRTStats = False
            End If

            'create the strings for each bid/ask variable and draw them seperately
            For i = 0 To mnNumRTFields - 1
                ' Gets string for each RealTime Statistic (Volume, Last, change, Bid, Ask, HorzDivider)
                sBidAsk = moRTData.GetRTStatisticEx(manRTFields(i), mnPeriodicity, mnCompression, mbCompactRTStats)

                fWidth = moPicture.TextWidth(sBidAsk)

                ' Fields that would not fit are dropped, not clipped. Exit Sub ends the whole
                ' routine, so every later field is skipped as well.
                If fNextTextX + fWidth + (10 * mfOnePixelSizeX) > _
                    matScales(lEnum).tDevScale.fOriginX + matScales(lEnum).tDevScale.fWidth Then

                    Exit Sub
                End If

                moPicture.Text(sBidAsk, (fNextTextX + (4 * mfOnePixelSizeX)), _
                                        fNextTBOY + (1 * mfOnePixelSizeY), 0, System.Math.Abs(matScales(lEnum).tDevScale.fHeight), _
                                        mlColorRTStatsText, moFont, DT_LEFT)

                ' Example: field width 40 at 0.5 units per pixel moves the next field 40 + 5 = 45
                ' units to the right.
                fNextTextX = fNextTextX + fWidth + (10 * mfOnePixelSizeX)

            Next i
        End If
    End Sub

    ''' <summary>
    ''' Measures the compact realtime text plus a 10-pixel gap per field against the controls panel
    ''' width. With no picture or realtime data it returns False and leaves mbShortButtons
    ''' unchanged.
    ''' </summary>
    Private Function ShortButtons() As Boolean
        If moPicture Is Nothing Or moRTData Is Nothing Then Return False
        Dim i As Integer
        Dim sBidAsk As String
        Dim fRTWidth As Single
        Dim fAreaWidth As Single

        For i = 0 To mnNumRTFields - 1
            sBidAsk = sBidAsk & moRTData.GetRTStatisticEx(manRTFields(i), mnPeriodicity, mnCompression, True)
        Next

        fAreaWidth = matScales(enuChartArea.enuChartAreaControlsPanel).tDevScale.fWidth
        fRTWidth = moPicture.TextWidth(sBidAsk) + (mnNumRTFields * 10) * mfOnePixelSizeX

        'CHECK: indicator buttons are too long or if there is any available space in the control button area
        mbShortButtons = fRTWidth > fAreaWidth
        ShortButtons = mbShortButtons
    End Function

    ''' <summary>
    ''' bDown swaps which edges get mlEXITCOLOR and which get the light colour. When API is False, a
    ''' fixed grey fill is used instead of lBackgroundColor.
    ''' </summary>
    Private Sub DrawButton(ByVal bDown As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lBackgroundColor As Integer, ByVal bArrow As Boolean)
        Dim fArrowX As Single
        Dim fArrowY As Single

        'DRAW: Outline the button with appropriate colors
        If moPicture.API = False Then
            If bDown Then
                moPicture.Line(enuLineStyle.enuLineStyleDot, fX, fY, fX + fWidth, fY + fHeight, &HFFC0C0C0)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY + fHeight, fX + fWidth, fY + fHeight, mlEXITCOLOR)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX, fY + fHeight, mlEXITCOLOR)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX + fWidth, fY, fX + fWidth, fY + fHeight, &HFFE0E0E0)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX + fWidth, fY, &HFFE0E0E0)
            Else
                moPicture.Line(enuLineStyle.enuLineStyleDot, fX, fY, fX + fWidth, fY + fHeight, &HFF808080)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY + fHeight, fX + fWidth, fY + fHeight, &HFFC0C0C0)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX, fY + fHeight, &HFFC0C0C0)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX + fWidth, fY, fX + fWidth, fY + fHeight, mlEXITCOLOR)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX + fWidth, fY, mlEXITCOLOR)
            End If
        Else
            ' The pressed state with API adds two extra lines, each offset by one unit.
            If bDown Then
                moPicture.Line(enuLineStyle.enuLineStyleDot, fX, fY, fX + fWidth, fY + fHeight, lBackgroundColor)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY + fHeight, fX + fWidth, fY + fHeight, mlEXITCOLOR)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX, fY + fHeight, mlEXITCOLOR)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX + fWidth, fY, fX + fWidth, fY + fHeight, &HFFFFFFFF)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX + fWidth, fY, &HFFFFFFFF)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX + 1, fY + fHeight + 1, fX + fWidth, fY + fHeight + 1, &HFFA0A0A0)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX + 1, fY - 1, fX + 1, fY + fHeight + 1, &HFFA0A0A0)
            Else
                moPicture.Line(enuLineStyle.enuLineStyleDot, fX, fY, fX + fWidth, fY + fHeight, lBackgroundColor)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY + fHeight, fX + fWidth, fY + fHeight, &HFFFFFFFF)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX, fY + fHeight, &HFFFFFFFF)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX + fWidth, fY, fX + fWidth, fY + fHeight, mlEXITCOLOR)
                moPicture.Line(enuLineStyle.enuLineStyleSolid, fX, fY, fX + fWidth, fY, mlEXITCOLOR)
            End If
        End If

        If bArrow Then
            fArrowX = fX + fWidth - 8
            fArrowY = fY + (fHeight / 2)
            ' The arrow is 10 units wide and 5 high, centred 8 units in from the right edge and
            ' filled with the background colour.
            moPicture.Triangle(fArrowX - 5, fArrowY - 3, fArrowX, fArrowY + 2, fArrowX + 5, fArrowY - 3, lBackgroundColor, 0)
        End If
    End Sub

    ''' <summary>
    ''' Locked uses a zero texture offset; unlocked shifts the texture source along X. The image is
    ''' drawn at 15 by 15.
    ''' </summary>
    Private Sub DrawLock(ByVal fX As Single, ByVal fY As Single, ByVal bLocked As Boolean)
        Dim fStartX As Single
        Dim fStartY As Single

        If bLocked = False Then
            fStartX = 0.0859375
            fStartY = 0
        End If

        moPicture.Texture(mlTexture, -1, 0.51171875, 0.18359375, 0.5703125, 0.2421875, fStartX, fStartY, fX, fY, 15, 15)
    End Sub
#End Region
#Region " Crosshair/DataValues functions "

    ''' <summary>
    ''' Returns 0 when the cursor is not over a record, and callers take 0 to mean "draw nothing".
    ''' Otherwise the width is the widest of a sample date, the current bar's date, the cursor value
    ''' and the largest width seen so far, plus 3. Example: sample date 60, bar date 72, price 50,
    ''' earlier maximum 65 gives 72 stored and 75 returned.
    ''' </summary>
    Private Function GetTextWidthDataWindow(ByVal lNumRec As Integer, ByRef adDate() As Date, ByVal bPrice As Boolean) As Single
        Dim lRec As Integer
        Dim fTBO As Single
        Dim fPrice As Single
        Dim fTextWidth As Single
        Dim fWidthPeriod As Single
        Dim fWidthValue As Single
        Dim lBasePeriodicity As enuPeriodicity
        Dim iBaseCompression As Int16

        ' Side effect: mfCrosshairsX is written back clamped to the graphs area, so the stored
        ' cursor X never lies outside the plot.
        mfCrosshairsX = GetPriceCrosshairsX(mfCrosshairsX)

        GetCurrentRecordHighlightedTBO(mbLogScale, mfCrosshairsX, mfCrosshairsY, lRec, fTBO, fPrice)
        If lRec < 0 Then
            fShortestDistanceDW = 0
            GetTextWidthDataWindow = 0
        ElseIf lRec >= lNumRec Then
            fShortestDistanceDW = 0
            GetTextWidthDataWindow = 0
        Else
            ' A changed pixel size means the saved maximum was measured in old units, so it is
            ' dropped before being compared.
            If mfOnePixelSizeX <> mfSavedOnePixelSizeDW Then
                'Width has changed so reset to zero else spacing will be wrong
                fShortestDistanceDW = 0
                mfSavedOnePixelSizeDW = mfOnePixelSizeX
            End If

            ' Calculated periodicities format dates with their base period, so the width is
            ' measured with the same format that DrawDataValuesWindow prints.
            If moDP IsNot Nothing AndAlso CPeriod.IsCalculated(mnPeriodicity) Then
                lBasePeriodicity = moDP.Period.BasePeriodicity
                iBaseCompression = moDP.Period.BaseCompression
            Else
                lBasePeriodicity = mnPeriodicity
                iBaseCompression = mnCompression
            End If
            ' The fixed sample date is only measured, never shown; its formatted width acts as the
            ' minimum width of the date column.
            fWidthPeriod = moPicture.TextWidth(CUtility.FormatDate(#11/12/2002 12:45:59 AM#, lBasePeriodicity, iBaseCompression))

            If UBound(adDate) > 0 Then
                fWidthValue = moPicture.TextWidth(CUtility.FormatDate(adDate(lRec), lBasePeriodicity, iBaseCompression))
            Else
                fWidthValue = 0
            End If

            fTextWidth = moPicture.TextWidth(TIIf(bPrice, CUtility.FormatPrice(fPrice), CUtility.FormatVolume(fPrice)))
            fWidthPeriod = TIIf(fWidthValue > fWidthPeriod, fWidthValue, fWidthPeriod)
            fWidthPeriod = TIIf(fTextWidth > fWidthPeriod, fTextWidth, fWidthPeriod)
            ' fShortestDistanceDW only grows, so the box does not shrink and jitter as the cursor
            ' moves onto narrower values. It resets only when the pixel size changes.
            fWidthPeriod = TIIf(fShortestDistanceDW > fWidthPeriod, fShortestDistanceDW, fWidthPeriod)
            If fWidthPeriod > fShortestDistanceDW Then fShortestDistanceDW = fWidthPeriod
            fWidthPeriod = fWidthPeriod + 3
            GetTextWidthDataWindow = fWidthPeriod
        End If
    End Function

    ''' <summary>
    ''' The right and left edges run one unit past the bottom line to close the corners, and the top
    ''' line sits one unit above the box.
    ''' </summary>
    Private Sub DrawFrameDataWindow(ByVal fLeftTopX As Single, ByVal fLeftTopY As Single, _
        ByVal fRightBottomX As Single, ByVal fRightBottomY As Single)

        'Shading for the data window
        moPicture.Line(enuLineStyle.enuLineStyleDot, fLeftTopX, fLeftTopY, fRightBottomX, fRightBottomY, mlColorDataValuesBackground)
        moPicture.Line(enuLineStyle.enuLineStyleSolid, fRightBottomX, fLeftTopY, fRightBottomX, fRightBottomY + 1, mlEXITCOLOR)

        'Bottom line of the data window
        moPicture.Line(enuLineStyle.enuLineStyleSolid, fLeftTopX, fRightBottomY, fRightBottomX, fRightBottomY, mlEXITCOLOR)

        'Left line of the data window
        moPicture.Line(enuLineStyle.enuLineStyleSolid, fLeftTopX, fLeftTopY, fLeftTopX, fRightBottomY + 1, mlEXITCOLOR)

        'Top line of the data window
        moPicture.Line(enuLineStyle.enuLineStyleSolid, fLeftTopX, fLeftTopY - 1, fRightBottomX, fLeftTopY - 1, mlEXITCOLOR)

    End Sub


    Private Function GetDataValuesWindowCorners(ByVal nColumn2 As Integer, ByVal fTextWidth As Single, _
        ByRef fXTopLeft As Single, _
        ByRef fYTopLeft As Single, _
        ByRef fXBottomRight As Single, _
        ByRef fYBottomRight As Single _
        ) As Boolean

        'Function returns true if the data values window fits on the screen
        'else it returns false.
        Dim fAreaX As Single
        Dim fAreaY As Single
        Dim fAreaRight As Single
        Dim fAreaBottom As Single

        Dim fWindowHeight As Single
        Dim fLineHeight As Single
        Dim nNumLines As Integer

        fLineHeight = moPicture.TextHeight("Open")

        ' Get number of lines needed
        If mbShowDateScale Then
            ' The row count must match the labels built in DrawDataValuesWindow: Date plus seven
            ' rows, one more for CloseDate when not time based, two more in debug. Example: line
            ' height 12 with 9 rows gives a window 110 high.
            nNumLines = TIIf(VTVBA110.modVBA.gbDebug Or mbDebug, 10, 8) + TIIf(Not moDP.Period.TimeBased, 1, 0)
        Else
            nNumLines = TIIf(VTVBA110.modVBA.gbDebug Or mbDebug, 9, 7)
        End If

        'Formula is:  (total number of lines X line height) + 2

        fWindowHeight = (fLineHeight * nNumLines) + 2

        'Exit if the window is wider or taller than the screen
        If nColumn2 + fTextWidth > matScales(1).tDevScale.fWidth Then
            ' On a False return the ByRef corners are left as passed in, and the caller must not
            ' draw.
            GetDataValuesWindowCorners = False
            Exit Function
        Else
            If fWindowHeight > Math.Abs(matScales(0).tDevScale.fHeight) Then
                GetDataValuesWindowCorners = False
                Exit Function
            End If
        End If

        'Get the location of the price area
        '   we will then use this to locate the data values window
        Call GetAreaCoordinates(enuChartArea.enuChartAreaPrice, fAreaX, fAreaY, fAreaRight, fAreaBottom)

        'Locate the Values and the Data Values Text window on top of the chart

        Select Case mnUseDataValuesWinPos
            Case enuDataValuesWinPos.enuTopLeftWin
                'The position of the data values window can be altered
                fXTopLeft = fAreaX - mfLeftMargin * mfOnePixelSizeX
                fYTopLeft = fAreaY + mfOnePixelSizeY

                ' Display below any SEC or Dynamic Target Box or Misc. vt box.  Must check
                ' plotname here because not all boxes are SEC or Dynamic Target boxes.
                Dim nPlot As IZalviRo

                ' The window moves down by only one line height, however many captioned plottables
                ' exist, because of the Exit For.
                For Each nPlot In matPlotInfo(1).colPlottable
                    'If showcaption is turned off or an SEC or Dynamic Target box then don't display
                    'values below it.  The caption is displayed below the item.
                    If TypeOf nPlot Is CPlottableBase AndAlso Not DirectCast(nPlot, CPlottableBase).DisplayCaption Then
                        Continue For
                    End If
                    If InStr(nPlot.Name, "Voted Signals") <> 0 OrElse InStr(nPlot.Name, "Dynamic Target") <> 0 Then Continue For

                    'Display below any other boxes
                    fYTopLeft = fYTopLeft + fLineHeight
                    Exit For
                Next
                fXBottomRight = fXTopLeft + nColumn2 + fTextWidth
                fYBottomRight = fYTopLeft + fWindowHeight

            Case enuDataValuesWinPos.enuBottomLeftWin
                'The position of the data values window can be altered
                fXTopLeft = fAreaX - mfLeftMargin * mfOnePixelSizeX
                fYTopLeft = fAreaBottom - mfOnePixelSizeY - fWindowHeight
                fXBottomRight = fXTopLeft + nColumn2 + fTextWidth
                fYBottomRight = fYTopLeft + fWindowHeight

            Case enuDataValuesWinPos.enuTopRightWin
                'alternate position for the data values window
                fXTopLeft = fAreaRight + mfLeftMargin * mfOnePixelSizeX - nColumn2 - fTextWidth
                fYTopLeft = fAreaY + mfOnePixelSizeY
                fXBottomRight = fXTopLeft + nColumn2 + fTextWidth
                fYBottomRight = fYTopLeft + fWindowHeight

            Case enuDataValuesWinPos.enuBottomRightWin
                'alternate position for the data values window
                fXTopLeft = fAreaRight + mfLeftMargin * mfOnePixelSizeX - nColumn2 - fTextWidth
                fYTopLeft = fAreaBottom - mfOnePixelSizeY - fWindowHeight
                fXBottomRight = fXTopLeft + nColumn2 + fTextWidth
                fYBottomRight = fYTopLeft + fWindowHeight

        End Select
        GetDataValuesWindowCorners = True

    End Function

    ''' <summary>
    ''' Labels and values are drawn as two separate text blocks joined by vbCrLf, so each label row
    ''' must stay in step with its value row in order and count.
    ''' </summary>
    Private Sub DrawDataValuesWindow(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, _
                            ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, _
                            ByRef adDate() As Date, _
                            ByRef bRefresh As Boolean, ByRef bOK As Boolean)


        'This routine draws the cross hair data values in the crosshair window
        Dim lTBO As Integer
        Dim lRec As Integer
        Dim fBaseValue As Single
        Dim fTextWidth As Single
        Dim bShowIndicatorValues As Boolean
        Dim sString As String
        Dim sDate As String
        Dim sTotalString As String
        Dim nColumn2 As Integer
        Dim fXTopLeft As Single
        Dim fYTopLeft As Single
        Dim fXBottomRight As Single
        Dim fYBottomRight As Single
        Dim fVisibleAreaWidth As Single
        Dim fVisibleAreaHeight As Single
        Dim iBaseCompression As Integer
        Dim lBasePeriodicity As enuPeriodicity
        Dim bPrice As Boolean
        Dim fATR As Single

        'CHECK: Abort if crosshairs are NOT currently visible
        mnCrossHairRec = -1
        ' The buffer is cleared and mnCrossHairRec reset before the visibility test, so hiding the
        ' crosshairs also removes a stale box.
        moPicture.ClearBuffer(mlDataValuesBuffer)
        If mbCrosshairs = False Then Exit Sub

        bPrice = True
        fTextWidth = GetTextWidthDataWindow(lNumRec, adDate, bPrice)

        ' A width of 0 means no record is under the cursor; the buffer stays cleared and disabled.
        If fTextWidth = 0 Then Exit Sub

        moPicture.EnableBuffer(mlDataValuesBuffer, True, 0)

        If moDP.Period.TimeBased = True Then
            ' nColumn2 is the widest label plus 11 units. "CloseDate" is longer than "Volume" and
            ' appears only on charts that are not time based.
            nColumn2 = CInt(moPicture.TextWidth("Volume")) + 11
        Else
            nColumn2 = CInt(moPicture.TextWidth("CloseDate")) + 11
        End If

        'If not enough space to show the current value in
        '  the data value window we will abort and exit this routine
        'GetDataValuesWindowCorners gets exactly the same data
        '   as in GetTextWidth function except that coordinates of the corners
        '   of the plot window are also outputed.

        If GetDataValuesWindowCorners(nColumn2, fTextWidth, fXTopLeft, fYTopLeft, fXBottomRight, fYBottomRight) = False Then Exit Sub

        ' bOK is True if mouse cursor is over a bar
        bOK = DrawCrossHairsEx(fXTopLeft, fYTopLeft, fXBottomRight, fYBottomRight, lNumRec, lTBO, lRec, bPrice, bShowIndicatorValues, fBaseValue, bRefresh)
        ' The record is stored even when bOK is False, that is, when the cursor is off a bar.
        mnCrossHairRec = lRec

        'Draw the frames of the data values window
        'When this call returns to OnCrossHairs function we transfer the complete buffer from temporary graphic
        '  area to main buffer.  At the same time we will output the contents of data values windows in to the
        '  same buffer
        DrawFrameDataWindow(fXTopLeft, fYTopLeft, fXBottomRight, fYBottomRight)

        fVisibleAreaWidth = matScales(0).tDevScale.fWidth

        'Visible area height can be negative
        fVisibleAreaHeight = Abs(matScales(0).tDevScale.fHeight)

        ' First the column of names.  Second the column of values

        If Not ShowDateScale Then
            sString = TL("Open") & vbCrLf _
                    & TL("High") & vbCrLf _
                    & TL("Low") & vbCrLf _
                    & TL("Close") & vbCrLf _
                    & TL("Volume") & vbCrLf _
                    & TL("ATR") & vbCrLf _
                    & TIIf(bPrice, TL("Price"), TL("Value")) ' Removed ChartArea
        ElseIf moDP.Period.TimeBased = False Then
            sString = TL("Date") & vbCrLf _
                    & TL("CloseDate") & vbCrLf _
                    & TL("Open") & vbCrLf _
                    & TL("High") & vbCrLf _
                    & TL("Low") & vbCrLf _
                    & TL("Close") & vbCrLf _
                    & TL("Volume") & vbCrLf _
                    & TL("ATR") & vbCrLf _
                    & TIIf(bPrice, TL("Price"), TL("Value")) ' Removed ChartArea
        Else
            sString = TL("Date") & vbCrLf _
                    & TL("Open") & vbCrLf _
                    & TL("High") & vbCrLf _
                    & TL("Low") & vbCrLf _
                    & TL("Close") & vbCrLf _
                    & TL("Volume") & vbCrLf _
                    & TL("ATR") & vbCrLf _
                    & TIIf(bPrice, TL("Price"), TL("Value")) ' Removed ChartArea
        End If

        'Just for debugging
        If gbDebug Or mbDebug Then sString = sString & vbCrLf & TL("TBO") & vbCrLf & TL("Rec")

        'The column of names
        moPicture.Text(sString, fXTopLeft + 3, fYTopLeft, _
            fVisibleAreaWidth, Abs(fVisibleAreaHeight), _
            mlColorDataValuesText, moFont, DT_LEFT)

        If lRec >= 0 And lRec < moDP.NumRec Then
            ' fATR stays 0 when lRec falls outside the record count, and the ATR row then shows
            ' zero.
            fATR = moDP.ATR(lRec)
        End If

        If moDP IsNot Nothing AndAlso CPeriod.IsCalculated(mnPeriodicity) Then
            lBasePeriodicity = moDP.Period.BasePeriodicity
            iBaseCompression = moDP.Period.BaseCompression
        Else
            lBasePeriodicity = mnPeriodicity
            iBaseCompression = mnCompression
        End If

        If Not ShowDateScale Then
            sDate = String.Empty
        Else
            sDate = CUtility.FormatDate(adDate(lRec), lBasePeriodicity, iBaseCompression)
            If Not moDP.Period.TimeBased Then
                sDate = sDate & vbCrLf & CUtility.FormatDate(moDP.CloseDate(lRec), lBasePeriodicity, iBaseCompression)
            End If
            ' The trailing line break keeps the Open value on the same row as the Open label.
            sDate = sDate & vbCrLf 'Always add a linefeed after date
        End If

        sTotalString = sDate & CUtility.FormatPrice(afOpen(lRec)) & vbCrLf & CUtility.FormatPrice(afHigh(lRec)) & vbCrLf & CUtility.FormatPrice(afLow(lRec)) & vbCrLf _
                        & CUtility.FormatPrice(afClose(lRec)) & vbCrLf & CUtility.FormatVolume(afVolume(lRec)) & vbCrLf & CUtility.FormatNumberEx(fATR)

        ' The Price/Value row appears only when the cursor is over a bar; otherwise its label
        ' shows with no value.
        If bOK = True Then
            sTotalString = sTotalString & vbCrLf & TIIf(bPrice, CUtility.FormatPrice(fBaseValue), TIIf(bShowIndicatorValues, CUtility.FormatVolume(fBaseValue), CUtility.FormatNumberEx(fBaseValue))) ' removed chartarea
        End If

        'Just for debugging
        If gbDebug Or mbDebug Then sTotalString = sTotalString & vbCrLf & lTBO & vbCrLf & lRec

        'The column of values
        moPicture.Text(sTotalString, fXTopLeft + nColumn2, fYTopLeft, _
            fVisibleAreaWidth, Abs(fVisibleAreaHeight), _
            mlColorDataValuesText, moFont, DT_LEFT)

        bRefresh = True

    End Sub


    ''' <summary>
    ''' With no moDP, bOK is set to False. With no moPicture, neither ByRef flag is touched.
    ''' </summary>
    Public Sub UpdateCrossHairs(ByRef bRefresh As Boolean, ByRef bOK As Boolean)

        'This is a starting code for the buffered crosshairs
        Dim sError As String = String.Empty
        Try

            If moPicture Is Nothing Then Exit Sub
            If moDP Is Nothing Then
                bOK = False
                Exit Sub
            End If

            bRefresh = True

            ' GDI+ draws into the data-values buffer and then renders it. Other picture types draw
            ' straight to the host with buffering switched off, and buffering is switched back on
            ' afterwards.
            If TypeOf moPicture Is CGDIPlus Then
                DrawDataValuesWindow(moDP.NumRec, moDP.ArrOpen, moDP.ArrHigh, moDP.ArrLow, moDP.ArrClose, moDP.ArrVolume, _
                    moDP.ArrDate, bRefresh, bOK)
                'Add the data values text to the buffer
                moPicture.DrawBuffer(mlDataValuesBuffer)

                'Render the cursor and its buffer
                CType(moPicture, CGDIPlus).RenderBuffer(mlDataValuesBuffer)

            Else ' VT640
                moPicture.BufferDrawing = False
                DrawDataValuesWindow(moDP.NumRec, moDP.ArrOpen, moDP.ArrHigh, moDP.ArrLow, moDP.ArrClose, moDP.ArrVolume, _
                    moDP.ArrDate, bRefresh, bOK)
                'chart is displayed off of the copped bitmap.  Don't reset it to draw on the host due to redraw process
                ' cursor is abandoned when moved over other windows off of the chart.
                moPicture.BufferDrawing = True

            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            ' Only exceptions accepted by FilterNativeException are logged here; any others
            ' propagate to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub


    Public Sub SetCrosshairVisible(ByVal bVisible As Boolean)

        Dim sError As String = String.Empty
        Try

            'ASSIGN: The public and private state
            mbCrosshairs = bVisible
            ' 1 means visible and 0 means hidden. The state is assigned before the picture check,
            ' so it holds even with no picture yet.
            mnCrosshairsState = CType(If(bVisible, 1, 0), enuCrosshairsStates)

            'FORCE: A refresh of the chart display
            If moPicture Is Nothing Then Exit Sub
            moPicture.Refresh()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    Public Sub SetCrossHairDate(ByVal dDate As Date)
        Dim lRec As Integer

        Dim sError As String = String.Empty
        Try
            ' Moved here to avoid post event release of control
            If mbSettingCrossHairDate Then Exit Sub
            'CONFIRM: Make sure the pieces we need exist
            If moPicture Is Nothing Or moDP Is Nothing Then Exit Sub
            ' If a user puts only one record on the screen, we should just ignore CrossHair setting.
            If moDP.NumRec < 2 Then Exit Sub

            ' The flag blocks re-entry while the crosshair is being placed. It is set inside the
            ' outer Try and cleared in the inner Finally, so an exception cannot leave it stuck.
            mbSettingCrossHairDate = True
            Try

                ' Find Record Independent of Chart Compression
                lRec = moDP.FindRecordByDate(dDate)

                ' The record is clamped into 0 to NumRec - 1, so a date past either end snaps the
                ' crosshair to the first or last bar.
                If lRec >= moDP.NumRec Then
                    lRec = moDP.NumRec - 1 'Subtract 1 because we want the last rec
                End If
                If lRec < 0 Then lRec = 0

                ' The cursor Y is placed on the bar's close, not kept at its previous height.
                Call CUtility.ScaleCoordinates(matScales(enuChartArea.enuChartAreaGraphsBase).tUserScale, False, _
                                               matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale, False, _
                                               moDP.TBO(lRec), moDP.Close(lRec), mfCrosshairsX, mfCrosshairsY)

                moPicture.SetCrossHairs(mbCrosshairs, mfCrosshairsX)

            Finally
                mbSettingCrossHairDate = False

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps X into the graphs base area so that record lookup never reads from outside the
    ''' plotted range.
    ''' </summary>
    Private Function GetPriceCrosshairsX(ByVal fCrosshairsX As Single) As Single

        If fCrosshairsX > matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale.fOriginX + _
            matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale.fWidth Then
            fCrosshairsX = matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale.fOriginX + _
                            matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale.fWidth
        ElseIf fCrosshairsX < matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale.fOriginX Then
            fCrosshairsX = matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale.fOriginX
        End If

        GetPriceCrosshairsX = fCrosshairsX

    End Function

    Private Sub GetCurrentRecordHighlightedTBO(ByVal bLogScale As Boolean, ByVal fCrosshairsX As Single, ByVal fCrosshairsY As Single, ByRef lRec As Integer, ByRef fTBO As Single, ByRef fPrice As Single)

        Dim lTBO As Integer

        Call CUtility.ScaleCoordinates(matScales(enuChartArea.enuChartAreaGraphsBase).tDevScale, False, _
            matScales(enuChartArea.enuChartAreaGraphsBase).tUserScale, _
                bLogScale, fCrosshairsX, fCrosshairsY, fTBO, fPrice)


        ' CInt rounds to nearest with ties to even, so 12.5 becomes 12 and 13.5 becomes 14. The
        ' bar picked is the nearest one, not the one to the left.
        lTBO = CInt(fTBO)

        lRec = moDP.FindRecordByTBO(lTBO)

        ' A record that cannot be found selects the first record rather than returning -1, so the
        ' lRec < 0 branch in the caller is not reached from here.
        If lRec < 0 Then lRec = 0
    End Sub

#End Region

End Class
#End If
#End If
