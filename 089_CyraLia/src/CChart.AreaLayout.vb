' Computes the pixel rectangle of every chart area (title rows, lock buttons, template and bid/ask
' strips, price plot, Fibonacci columns, scale columns, stacked indicator plots, volume, dates,
' signals and window buttons), then the logical coordinate range each area maps to. CalculateAreas
' measures sizes through the Draw* calls and the picture's text widths, stores each rectangle with
' SetChartScale into matScales, and calls CalculateControlArea for the title-bar buttons. Stored
' rectangles keep the origin Y at the bottom edge with a negative height. CreatePictureScales
' reads matScales afterwards and turns the price, volume, grid, signal and full-plot entries into
' scale handles on moPicture, so it needs a finished CalculateAreas pass.
#Region "Imports..."

Imports System.Math
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports ZenveLor
Imports ZenveLor.INSProps
Imports VTVotingEngine110
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain

#End Region

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia, ZenveLor.IOTGraph, ZenveLor.IOTDataNotify, ZenveLor.IOTAnalyzeNotify, ZenveLor.IOTPicture, ZenveLor.IOTGraphManager, ZenveLor.IOTGraphNotify, System.IDisposable

    ''' <summary>
    ''' Lays out the chart inside fX, fY, fWidth, fHeight for bars lStartTBO through lEndTBO. When
    ''' bForceLongButtons is False it first calls itself once with True, so a complete long-label
    ''' layout exists before ShortButtons() picks the label set; the nested call passes True and
    ''' cannot recurse again. SetChartScale calls with False set a pixel rectangle, and those with
    ''' True set the logical range of the same area.
    ''' </summary>
    Private Sub CalculateAreas(ByVal fX As Single, ByVal fY As Single, _
                               ByVal fWidth As Single, ByVal fHeight As Single, _
                               ByVal fMinPrice As Single, ByVal fMaxPrice As Single, _
                               ByVal fClosePrice As Single, _
                               ByVal fMaxVolume As Single, _
                               ByVal lStartTBO As Integer, _
                               ByVal lEndTBO As Integer, _
                               ByVal bForceLongButtons As Boolean)
        ' Holds the horizontal width of the price scale column; every scale column, the title's
        ' usable width and the Fibonacci offsets are sized from it.
        Dim nPriceScaleHeight As Integer
        Dim nMinPriceScaleHeight As Integer
        Dim ePlot As enuChartArea
        Dim nT As Single
        Dim nY As Single
        Dim nPixelWidthButtonText As Integer
        Dim nChevronAreaWidth As Integer
        Dim nPixelHeightTitleArea As Integer
        Dim nPixelHeightTitleScaleArea As Integer
        Dim nPixelHeightDateArea As Integer
        Dim nLeft As Integer
        Dim nRight As Integer
        Dim nTop As Integer
        Dim nMinTitleHeight As Integer
        Dim nPixelHeightSignalArea As Integer
        Dim oPeriod As VelnoMex.CPeriod
        Dim nText As Integer
        Dim nHalfTextPx As Integer
        Dim bShortButtons As Boolean
        Dim aTemp As enuChartArea

        ' Padding added to most button label widths; the Synchronization and Zoom buttons are
        ' measured without it.
        nHalfTextPx = 17 * mfOnePixelSizeX

        If moPicture Is Nothing Then Exit Sub

        '--------------------------------------
        '               Left Side
        '--------------------------------------
        '                price
        '               Chevron
        nPriceScaleHeight = DrawPriceScale(False, True, fHeight - nPixelHeightTitleArea - nPixelHeightDateArea - fHeight * matPlotInfo(PLOT_VOLUME).fHeightPercent, fMinPrice, fMaxPrice, fClosePrice, True)
        ' The price scale column must also fit the volume scale labels, so the wider of the two
        ' measurements is kept.
        nMinPriceScaleHeight = DrawVolumeScale(False, fMaxVolume)
        nPriceScaleHeight = TIIf(nMinPriceScaleHeight > nPriceScaleHeight, nMinPriceScaleHeight, nPriceScaleHeight)

        '--------------------------------------
        '               Mid Right Side
        '--------------------------------------
        'the normal titlebar
        '--------------------------------------
        '             Bottom Right Side
        '--------------------------------------
        '                titlebar
        '                   date
        '            vol/signals/plot
        nPixelHeightTitleArea = DrawTitle(False)
        ' The title row is at least 14 pixel units high even when DrawTitle reports less.
        nPixelHeightTitleArea = TIIf(nPixelHeightTitleArea < 14 * mfOnePixelSizeY, 14 * mfOnePixelSizeY, nPixelHeightTitleArea)
        ' The second row (lock buttons, template, bid/ask) is the title height plus two pixel
        ' units.
        nPixelHeightTitleScaleArea = nPixelHeightTitleArea + CInt(2 * mfOnePixelSizeY)

        ' In modeLetterSend the second row gets zero height, so the template, bid/ask and lock
        ' areas collapse and the plots gain that height.
        If goGlobals.Mode = ZenveLor.enuMode.modeLetterSend Then
            nPixelHeightTitleScaleArea = 0
        End If

        nPixelHeightDateArea = DrawDateScale(lStartTBO, lEndTBO, False, False, fWidth)
        ' The date row is at least 30 pixel units high.
        nPixelHeightDateArea = TIIf(nPixelHeightDateArea < 30 * mfOnePixelSizeY, 30 * mfOnePixelSizeY, nPixelHeightDateArea)
        ' Span of the title-bar window buttons: CalculateControlArea steps each by
        ' nPixelHeightTitleArea - 2 and places exactly three. With a 14-unit title this is 3 * 12
        ' + 1 = 37, and the scale column is widened to at least that.
        nMinTitleHeight = 3 * (nPixelHeightTitleArea - 2) + 1
        nPriceScaleHeight = TIIf(nPriceScaleHeight > nMinTitleHeight, nPriceScaleHeight, nMinTitleHeight)
        ' The signals strip is a fixed 14, not multiplied by the pixel size.
        nPixelHeightSignalArea = TIIf(mbSignalsVisible, 14, 0)
        ' Each enabled Fibonacci term adds a 12-pixel column beside the price plot; a disabled
        ' term contributes 0.
        nLeft = TIIf(goPatternMgr.FibonacciEnabled(ZenveLor.enuTerm.enuTermShort), 12 * mfOnePixelSizeX, 0)
        nRight = TIIf(goPatternMgr.FibonacciEnabled(ZenveLor.enuTerm.enuTermMedium), 12 * mfOnePixelSizeX, 0)
        nTop = TIIf(goPatternMgr.FibonacciEnabled(ZenveLor.enuTerm.enuTermLong), 12 * mfOnePixelSizeX, 0)
        ' Without moDP there is no chevron column.
        If moDP Is Nothing Then
            nChevronAreaWidth = 0
        Else
            nChevronAreaWidth = goBrokerManager.ChevronAreaWidth(msChartID, Me, moDP)
        End If
        ' Minimum width reserved for the columns beside the price plot. With the scale on the
        ' right it is the wider of scale and chevron plus all Fibonacci columns, e.g. scale 50,
        ' chevron 60, short and long Fibonacci on at one unit per pixel gives 60 + 24 = 84; with
        ' the scale on the left only the scale width counts.
        mnMinPriceAreaPixelOffset = TIIf(mbScaleAtLeft, nPriceScaleHeight, Max(nPriceScaleHeight, nChevronAreaWidth)) + TIIf(mbScaleAtLeft, 0, nLeft + nRight + nTop)
        ' A larger user-set offset overrides the computed minimum.
        If mnUserPriceAreaPixelOffset > mnMinPriceAreaPixelOffset Then
            mnMinPriceAreaPixelOffset = mnUserPriceAreaPixelOffset
        End If
        ' Widen the scale column so that it plus the Fibonacci columns fills the minimum; in the
        ' example above 84 - 24 = 60. The current mnPriceAreaPixelOffset is applied the same way
        ' next, and both steps only ever widen the column.
        If mnMinPriceAreaPixelOffset > nPriceScaleHeight Then
            nPriceScaleHeight = mnMinPriceAreaPixelOffset - TIIf(mbScaleAtLeft, 0, nLeft + nRight + nTop)
        End If
        If mnPriceAreaPixelOffset > nPriceScaleHeight Then
            nPriceScaleHeight = mnPriceAreaPixelOffset - TIIf(mbScaleAtLeft, 0, nLeft + nRight + nTop)
        End If

        'keep short buttons for quick mouse moving
        If bForceLongButtons Then
            bShortButtons = False
        Else
            ' Full pass with long labels, whose stored areas ShortButtons() then judges;
            ' everything after this overwrites those areas with the chosen label set.
            CalculateAreas(fX, fY, fWidth, fHeight, fMinPrice, fMaxPrice, fClosePrice, fMaxVolume, lStartTBO, lEndTBO, True)
            bShortButtons = ShortButtons()
        End If

        'calculate static scale areas
        If Not mbTitlebarVisible Then
            ' A hidden title gets height -1, giving it a one-unit rectangle just above fY and
            ' shifting every row computed from this value up by one.
            nPixelHeightTitleArea = -1
        End If
        ' The title spans fY to fY + title height: origin at the bottom edge, negative height.
        ' TitlePure is the same row minus the scale column and two more units.
        SetChartScale(enuChartArea.enuChartAreaTitle, False, False, fX, fY + nPixelHeightTitleArea, fWidth, -nPixelHeightTitleArea)
        SetChartScale(enuChartArea.enuChartAreaTitlePure, False, False, fX, fY + nPixelHeightTitleArea, fWidth - nPriceScaleHeight - 2, -nPixelHeightTitleArea)

        'calculate lock area
        nY = fX + fWidth
        If moPicture Is Nothing Then Exit Sub
        ' Lock buttons are laid right to left from nY, which starts at the right edge: each
        ' visible button moves nY left by its width plus a 3-unit gap, and a hidden one gets width
        ' 0 at the current nY and takes no space.
        nPixelWidthButtonText = moPicture.TextWidth(TIIf(bShortButtons, " S ", " Scale ")) + nHalfTextPx
        If mbLockAutoScaleVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        SetChartScale(enuChartArea.enuChartAreaLockAutoScale, False, False, nY, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)

        nPixelWidthButtonText = moPicture.TextWidth(TIIf(bShortButtons, TL(" G "), TL(" Group "))) + nHalfTextPx
        If mbLockGroupVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        ' The bottom edge is copied from the previously stored button so all lock buttons share
        ' one row.
        SetChartScale(enuChartArea.enuChartAreaLockGroup, False, False, nY, matScales(enuChartArea.enuChartAreaLockAutoScale).tDevScale.fOriginY, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)

        nPixelWidthButtonText = moPicture.TextWidth(" 0 ")
        If mbLockSynchVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        SetChartScale(enuChartArea.enuChartAreaLockSynchronization, False, False, nY, matScales(enuChartArea.enuChartAreaLockGroup).tDevScale.fOriginY, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)

        nPixelWidthButtonText = moPicture.TextWidth(" " & LockSymbolText(bShortButtons) & " ") + nHalfTextPx
        If mbLockSymbolVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        SetChartScale(enuChartArea.enuChartAreaLockSymbol, False, False, nY, matScales(enuChartArea.enuChartAreaLockSynchronization).tDevScale.fOriginY, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)

        If Not moDP Is Nothing Then
            ' Prefer the data provider's period; otherwise build one from the stored periodicity
            ' and compression.
            oPeriod = New CPeriod(moDP.Period)
        Else
            oPeriod = CProfile.GetPeriod(mnPeriodicity, mnCompression)
        End If
        If Not oPeriod Is Nothing Then
            nPixelWidthButtonText = moPicture.TextWidth("  " & oPeriod.ShortDescriptionTL & " ")
        End If
        nText = moPicture.TextWidth(TIIf(bShortButtons, " P ", " Period "))
        ' With the timeframe locked the button is as wide as the period description measured
        ' above; otherwise it uses the generic Period or P label width.
        nPixelWidthButtonText = TIIf(Not mbLockTimeFrame, nText, nPixelWidthButtonText) + nHalfTextPx
        If mbLockTimeframeVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        ' The bottom edge is copied from LockGroup, which sits on the same row.
        SetChartScale(enuChartArea.enuChartAreaLockTimeFrame, False, False, nY, matScales(enuChartArea.enuChartAreaLockGroup).tDevScale.fOriginY, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)


        nPixelWidthButtonText = moPicture.TextWidth(TIIf(bShortButtons, " Z ", " Zoom "))
        If mbLockZoomVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        SetChartScale(enuChartArea.enuChartAreaLockZoom, False, False, nY, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)

        nPixelWidthButtonText = CInt(moPicture.TextWidth(TIIf(bShortButtons, " T ", " Trade "))) + nHalfTextPx

        If mbLockTradeVisible Then
            nY = nY - nPixelWidthButtonText - 3
        Else
            nPixelWidthButtonText = 0
        End If
        SetChartScale(enuChartArea.enuChartAreaLockTrade, False, False, nY, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea, nPixelWidthButtonText, -nPixelHeightTitleScaleArea)

        Dim sButtonText As String
        ' Custom and strategy templates get a fixed label, others show the template name, each in
        ' a short or long form.
        If moTemplate.Custom Then
            sButtonText = TIIf(bShortButtons, TL(" T: (custom) "), TL(" Template: (custom) "))
        Else
            If moTemplate.StrategyTemplate Then
                sButtonText = TIIf(bShortButtons, TL(" T: (strategy) "), TL(" Template: (strategy) "))
            Else
                sButtonText = TIIf(bShortButtons, TL(" T: %1 ", moTemplate.Name), TL(" Template: %1 ", moTemplate.Name))
            End If
        End If
        nPixelWidthButtonText = CInt(moPicture.TextWidth(sButtonText)) + nHalfTextPx
        ' The template button is anchored at the left edge fX, three units wider than its padded
        ' text.
        SetChartScale(enuChartArea.enuChartAreaTemplate, False, False, fX, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea, nPixelWidthButtonText + 3, -nPixelHeightTitleScaleArea)

        Dim nWidth As Single
        ' Pick the leftmost visible lock button: buttons were placed in this order, each left of
        ' the previous, so the last visible one wins. With none visible, LockAutoScale, a
        ' zero-width area at the right edge, is used.
        aTemp = enuChartArea.enuChartAreaLockAutoScale
        If mbLockGroupVisible Then aTemp = enuChartArea.enuChartAreaLockGroup
        If mbLockSynchVisible Then aTemp = enuChartArea.enuChartAreaLockSynchronization
        If mbLockSymbolVisible Then aTemp = enuChartArea.enuChartAreaLockSymbol
        If mbLockTimeframeVisible Then aTemp = enuChartArea.enuChartAreaLockTimeFrame
        If mbLockZoomVisible Then aTemp = enuChartArea.enuChartAreaLockZoom
        If mbLockTradeVisible Then aTemp = enuChartArea.enuChartAreaLockTrade
        ' Bid/ask fills the gap between the template button and the leftmost lock button, leaving
        ' 15 units spare; nPixelWidthButtonText still holds the template width here. Example: fX
        ' 0, leftmost lock at 400, template 120 gives width 265 starting at 119. A gap under one
        ' unit becomes -1.
        nWidth = matScales(aTemp).tDevScale.fOriginX - fX - 15 - nPixelWidthButtonText
        If nWidth < 1 Then
            nWidth = -1
        End If
        SetChartScale(enuChartArea.enuChartAreaBidAsk, False, False, fX + nPixelWidthButtonText + 3 - 4, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea, nWidth, -nPixelHeightTitleScaleArea) 'HACK -4 gap

        'calculate plot areas
        mfTotalUsableHeight = fHeight - nPixelHeightTitleArea - nPixelHeightTitleScaleArea - nPixelHeightDateArea - nPixelHeightSignalArea

        ' The usable height is known only after every fixed row is subtracted; FixFullPlotSize
        ' runs before any matPlotInfo(...).nHeight is read below.
        FixFullPlotSize(mfTotalUsableHeight)

        'price plot
        SetChartScale(enuChartArea.enuChartAreaPrice, False, False, fX + mfLeftMargin + TIIf(mbScaleAtLeft, nPriceScaleHeight, 0), fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea + nPixelHeightDateArea + matPlotInfo(enuChartArea.enuChartAreaPrice).nHeight, fWidth - nPriceScaleHeight - TIIf(mbScaleAtLeft, nChevronAreaWidth, 0) - nLeft - nRight - nTop - mfLeftMargin - mfRightMargin, -1 * matPlotInfo(enuChartArea.enuChartAreaPrice).nHeight)

        ' The price plot set above sits just below the date row and is narrowed by the scale
        ' column, the chevron when the scale is at left, all Fibonacci columns and both margins.
        ' The Fibonacci columns follow it left to right as short, medium, long term, sharing its
        ' top and height; with the scale at left and FibonacciWidth equal to mnFIBAREAWIDTHPX they
        ' shift right by mfRightMargin - 12 when that margin is at least 12.
        SetChartScale(enuChartArea.enuChartAreaFibST, False, False, fX + fWidth - TIIf(mbScaleAtLeft, nChevronAreaWidth, nPriceScaleHeight) - nTop - nRight - nLeft + TIIf(mbScaleAtLeft And FibonacciWidth = mnFIBAREAWIDTHPX, TIIf(12 > mfRightMargin, 0, mfRightMargin - 12), 0), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, nLeft, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)
        SetChartScale(enuChartArea.enuChartAreaFibMT, False, False, fX + fWidth - TIIf(mbScaleAtLeft, nChevronAreaWidth, nPriceScaleHeight) - nTop - nRight + TIIf(mbScaleAtLeft And FibonacciWidth = mnFIBAREAWIDTHPX, TIIf(12 > mfRightMargin, 0, mfRightMargin - 12), 0), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, nRight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)
        SetChartScale(enuChartArea.enuChartAreaFibLT, False, False, fX + fWidth - TIIf(mbScaleAtLeft, nChevronAreaWidth, nPriceScaleHeight) - nTop + TIIf(mbScaleAtLeft And FibonacciWidth = mnFIBAREAWIDTHPX, TIIf(12 > mfRightMargin, 0, mfRightMargin - 12), 0), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, nTop, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)

        'price scale area
        SetChartScale(enuChartArea.enuChartAreaPriceScale, False, False, fX + TIIf(mbScaleAtLeft, 0, fWidth - nPriceScaleHeight), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, nPriceScaleHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)

        'chevron area
        SetChartScale(enuChartArea.enuChartAreaChevron, False, False, fX + fWidth - TIIf(mbScaleAtLeft, nChevronAreaWidth, nPriceScaleHeight), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, nChevronAreaWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)

        'information link area
        SetChartScale(enuChartArea.enuChartAreaInformationLink, False, False, fX + fWidth - TIIf(mbScaleAtLeft, nChevronAreaWidth, nPriceScaleHeight) + 4, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea + 2, 12, 12)

        'full plot(s)
        SetChartScale(enuChartArea.enuChartAreaFullPlot, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fHeight - matPlotInfo(PLOT_VOLUME).nHeight - nPixelHeightSignalArea, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matPlotInfo(enuChartArea.enuChartAreaFullPlot).nHeight)
        ' Every plot scale column reuses the price scale column's x and width and takes its
        ' vertical extent from the plot it labels.
        SetChartScale(enuChartArea.enuChartAreaFullPlotScale, False, False, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fOriginY, nPriceScaleHeight, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fHeight)

        If mnNumFullPlots > 0 Then
            ' Indicator plots stack upward from the top of the volume and signals strips. Example:
            ' fY 0, fHeight 600, volume 80, signals 14 gives nT 506; indicators of height 60 and
            ' 40 occupy 446 to 506 and 406 to 446.
            nT = fY + fHeight - matPlotInfo(PLOT_VOLUME).nHeight - nPixelHeightSignalArea
            ' Visits indicators in enum order; hidden ones are not touched and keep their earlier
            ' rectangles.
            For ePlot = enuChartArea.enuChartAreaIndicator0 To enuChartArea.enuChartAreaIndicator015
                If matPlotInfo(ePlot).bVisible Then
                    SetChartScale(ePlot, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, nT, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matPlotInfo(ePlot).nHeight)
                    ' Each indicator's scale area sits at 33 plus the indicator's offset from
                    ' Indicator0 in the area table, and copies the indicator's vertical extent.
                    SetChartScale(33 + ePlot - enuChartArea.enuChartAreaIndicator0, False, False, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(ePlot).tDevScale.fOriginY, nPriceScaleHeight, matScales(ePlot).tDevScale.fHeight)
                    nT = nT - matPlotInfo(ePlot).nHeight
                End If
            Next
        End If

        'volume plot
        SetChartScale(enuChartArea.enuChartAreaVolume, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fHeight - TIIf(mbSignalsVisible, 2, 1) - nPixelHeightSignalArea, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matPlotInfo(PLOT_VOLUME).nHeight + 2)
        ' The volume plot set above ends one unit above the signals strip, or two when signals
        ' show, and is two units shorter than its stored height; its scale reads the PLOT_VOLUME
        ' entry.
        SetChartScale(enuChartArea.enuChartAreaVolumeScale, False, False, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(PLOT_VOLUME).tDevScale.fOriginY, nPriceScaleHeight, matScales(PLOT_VOLUME).tDevScale.fHeight)

        'date area
        SetChartScale(enuChartArea.enuChartAreaDates, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + nPixelHeightTitleArea + nPixelHeightTitleScaleArea + nPixelHeightDateArea, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -nPixelHeightDateArea)

        'signals area
        SetChartScale(enuChartArea.enuChartAreaSignals, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fHeight - 1, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -nPixelHeightSignalArea)

        ' The date row lies between the second title row and the price plot and the signals strip
        ' ends one unit above the bottom; the window buttons go into the title row next.
        CalculateControlArea(fX, fY, fWidth, fHeight, nPixelHeightTitleArea)

        '--------------------------------------
        '                User Scale
        '--------------------------------------
        SetChartScale(enuChartArea.enuChartAreaZMin, True, False, 0, 0, 1, 1)
        ' From here the True flag sets logical ranges. Button and title areas just get the unit
        ' square.
        SetChartScale(enuChartArea.enuChartAreaTitle, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaTitlePure, True, False, 0, 0, 1, 1)
        ' Bar-based areas start at lStartTBO - 0.5 and span lEndTBO - lStartTBO + 1, so each bar
        ' is centred on its index: bars 100 to 149 give 99.5 to 149.5, 50 units wide.
        SetChartScale(enuChartArea.enuChartAreaDates, True, False, lStartTBO - 0.5, 0, lEndTBO - lStartTBO + 1, 1)
        ' Every price-based area shares fMinPrice to fMaxPrice and the log flag, so their y
        ' positions line up with the price plot.
        SetChartScale(enuChartArea.enuChartAreaPrice, True, mbLogScale, lStartTBO - 0.5, fMinPrice, lEndTBO - lStartTBO + 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaFibST, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaFibMT, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaFibLT, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaPriceScale, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaChevron, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaInformationLink, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaStops, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        ' The volume range is fMaxVolume scaled by mfVOLUMESLACK, and the volume scale column uses
        ' the same range.
        SetChartScale(enuChartArea.enuChartAreaVolume, True, False, lStartTBO - 0.5, 0, lEndTBO - lStartTBO + 1, fMaxVolume * mfVOLUMESLACK)
        SetChartScale(enuChartArea.enuChartAreaVolumeScale, True, False, 0, 0, 1, fMaxVolume * mfVOLUMESLACK)
        SetChartScale(enuChartArea.enuChartAreaSignals, True, False, lStartTBO - 0.5, 0, lEndTBO - lStartTBO + 1, 1)
        ' Full plots use a fixed vertical range of -1 to 1.
        SetChartScale(enuChartArea.enuChartAreaFullPlot, True, False, lStartTBO - 0.5, -1, lEndTBO - lStartTBO + 1, 2)
        SetChartScale(enuChartArea.enuChartAreaFullPlotScale, True, False, 0, -1, 1, 2)

        SetChartScale(enuChartArea.enuChartAreaControlsMinimize, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaControlsRestore, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaControlsMaximize, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaControlsClose, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaTemplate, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaBidAsk, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockZoom, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockSymbol, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockSynchronization, True, False, 0, 0, 1, 1)
        ' LockLeftDate gets a logical range here but no rectangle in this method.
        SetChartScale(enuChartArea.enuChartAreaLockLeftDate, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockTimeFrame, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockAutoScale, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockGroup, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockTrade, True, False, 0, 0, 1, 1)

    End Sub

    ''' <summary>
    ''' Places the title-bar window buttons leftwards from the right edge, stepping
    ''' nPixelHeightTitleArea - 2 with each button one unit narrower than the step. Close is always
    ''' placed; Maximize unless maximized, Restore unless normal, Minimize unless minimized, so
    ''' exactly three appear. Example: normal state, right edge 800, title 14: Close at 788,
    ''' Maximize at 776, Minimize at 764, each 11 wide. A skipped button keeps its earlier
    ''' rectangle.
    ''' </summary>
    Private Sub CalculateControlArea(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nPixelHeightTitleArea As Integer)
        Dim nCount As Integer

        'maximize, restore, close
        nCount = 1
        SetChartScale(enuChartArea.enuChartAreaControlsClose, False, False, fX + fWidth - nCount * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, -nPixelHeightTitleArea)
        If mnWindowState <> System.Windows.Forms.FormWindowState.Maximized Then
            nCount = nCount + 1
            SetChartScale(enuChartArea.enuChartAreaControlsMaximize, False, False, fX + fWidth - nCount * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, 0 - nPixelHeightTitleArea)
        End If
        If mnWindowState <> System.Windows.Forms.FormWindowState.Normal Then
            nCount = nCount + 1
            SetChartScale(enuChartArea.enuChartAreaControlsRestore, False, False, fX + fWidth - nCount * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, 0 - nPixelHeightTitleArea)
        End If
        If mnWindowState <> System.Windows.Forms.FormWindowState.Minimized Then
            nCount = nCount + 1
            SetChartScale(enuChartArea.enuChartAreaControlsMinimize, False, False, fX + fWidth - nCount * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, 0 - nPixelHeightTitleArea)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the drawing scale handles on moPicture from matScales, so it must follow
    ''' CalculateAreas. A handle of 0 means none exists; each live one is destroyed and reset before
    ''' its replacement is created.
    ''' </summary>
    Private Sub CreatePictureScales()
        If moPicture Is Nothing Then Exit Sub
        If mlBarScale <> 0 Then moPicture.DestroyScale(mlBarScale) : mlBarScale = 0
        If mlVolumeScale <> 0 Then moPicture.DestroyScale(mlVolumeScale) : mlVolumeScale = 0
        If mlPriceScale <> 0 Then moPicture.DestroyScale(mlPriceScale) : mlPriceScale = 0
        If mlPriceGridScale <> 0 Then moPicture.DestroyScale(mlPriceGridScale) : mlPriceGridScale = 0
        If mlSignalsScale <> 0 Then moPicture.DestroyScale(mlSignalsScale) : mlSignalsScale = 0
        If mlPlotScale <> 0 Then moPicture.DestroyScale(mlPlotScale) : mlPlotScale = 0
        ' Stored rectangles have a bottom origin and negative height; adding the height gives the
        ' top edge, and negating it gives the positive height passed to the picture.
        mlBarScale = moPicture.CreateUserDevScaleEx(mbLogScale, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight)
        mlVolumeScale = moPicture.CreateUserDevScale(matScales(enuChartArea.enuChartAreaVolume).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaVolume).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaVolume).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaVolume).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaVolume).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fHeight)
        ' The grid scale is inset one unit on each side and its x range is 0 to 1, so only its
        ' price axis follows the data.
        mlPriceGridScale = moPicture.CreateUserDevScaleEx(mbLogScale, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + 1, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth - 2, -matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, 0, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY, 1, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight)
        mlPriceScale = moPicture.CreateUserDevScaleEx(mbLogScale, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fHeight)
        ' Signals and full-plot handles are created only when those areas are in use; otherwise
        ' they stay 0 after the destroy step.
        If mbSignalsVisible Then
            mlSignalsScale = moPicture.CreateUserDevScale(matScales(enuChartArea.enuChartAreaSignals).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaSignals).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaSignals).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaSignals).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaSignals).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fHeight)
        End If
        If mnNumFullPlots > 0 Then
            mlPlotScale = moPicture.CreateUserDevScale(matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fHeight)
        End If

    End Sub


End Class
