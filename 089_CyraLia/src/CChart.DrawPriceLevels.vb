' Draws price-area overlays for the chart: Fibonacci retracement markers for each enabled term, an
' earnings marker, trade-scope probability bands with their labels, and the price scale's labels,
' ticks and grid. Each method has its own picture buffer. It clears that buffer, checks its inputs
' and enables the buffer before drawing, so an early exit leaves that layer empty.
' ConvertCoordinates is used in both directions: with True it maps time/price values to device
' units, and with False it maps device units back to time/price. DrawPriceScale picks the log or
' linear scale. The linear path gets a rounded step and format from DeterminePriceFormat, draws
' one DrawPriceScaleItem per label, and records the widest label in mfMaxPriceScaleWidth.
#Region "Imports..."


Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VTVotingEngine110
Imports VTGraphs110.CIndicatorDisplayGroup
Imports VTVBA110.modVBA
Imports ZenveLor.modNumbers
Imports VTVotingEngine110.frmAdjustWeights
Imports ZenveLor

Imports ZenveLor.FIdentifier.enumKnownIdentifiers

#End Region

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia
    Implements ZenveLor.IOTGraph
    Implements ZenveLor.IOTDataNotify
    Implements ZenveLor.IOTAnalyzeNotify
    Implements ZenveLor.IOTPicture
    Implements ZenveLor.IOTGraphManager
    Implements ZenveLor.IOTGraphNotify
    Implements System.IDisposable

#Region "EXPLICIT DRAW and PRINT Methods..."

#Region "DrawFibonacciLevels..."

    ''' <summary>
    ''' Puts a small bracket at the left of each enabled term's Fibonacci area, marking the
    ''' retracement levels at the last visible record. For each term it calls the pivot-point
    ''' calculation and then indFibonacciRetracements. It exits without drawing when no term is
    ''' enabled, when there is no data, or when the visible range is a single record.
    ''' </summary>
    Private Sub DrawFibonacciLevels()
        'check to see if a Fibonaccible indicator is being used by the pattern manager.

        Dim fFibLevel38 As Single, fFibLevel50 As Single, fFibLevel62 As Single, fFibLevel100 As Single

        ' Single-element array whose only value is set to 0 below and passed to the pivot-point
        ' calculation.
        Dim fHighs(0) As Single

        ' Cleared before any check, so turning every term off also erases markers drawn earlier.
        moPicture.ClearBuffer(mlFibonacciBuffer)

        If goPatternMgr.FibonacciEnabled(enuTerm.enuTermShort) = False And _
            goPatternMgr.FibonacciEnabled(enuTerm.enuTermMedium) = False And _
            goPatternMgr.FibonacciEnabled(enuTerm.enuTermLong) = False Then Exit Sub

        If moDP Is Nothing Then Exit Sub
        If moDP.NumRec <= 0 Then Exit Sub

        Dim lStartRec As Integer, lEndRec As Integer
        ' A left date before the first record gives a negative index, which is moved to 0. A right
        ' date that is not found ends the method instead.
        lStartRec = moDP.FindRecordByTBO(mlTBOLeftDate)
        If lStartRec < 0 Then lStartRec = 0
        lEndRec = moDP.FindRecordByTBO(mlTBORightDate)

        If lEndRec < 0 Then Exit Sub
        If lStartRec = lEndRec Then Exit Sub

        Dim lColor As Integer

        ' Picks a darker green (&HC000) when the background's green byte is above &H80, otherwise
        ' full green (&HFF00). For example, a background of &H00E0E0 gives &HC000.
        lColor = TIIf((mlColorBackground And &HFF00&) > &H8000&, &HC000, &HFF00)
        ' mlEXITCOLOR is OR-ed into the colour only when the picture is not in API mode.
        If moPicture.API = False Then
            lColor = lColor Or mlEXITCOLOR
        End If

        Dim lAlignmentX As Integer, fAlignmentY As Single

        Dim fMinY As Single, fMaxY As Single

        Dim sChartAreaName As String

        moPicture.EnableBuffer(mlFibonacciBuffer, True, 0)

        ' The short-term area's vertical limits are used for every term; only the X position
        ' changes per term. The tests below count a Y as inside when it is below fMinY and above
        ' fMaxY.
        fMinY = matScales(enuChartArea.enuChartAreaFibST).tDevScale.fOriginY
        fMaxY = matScales(enuChartArea.enuChartAreaFibST).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaFibST).tDevScale.fHeight

        fHighs(0) = 0 'highest high

        Dim lTerm As enuTerm, lChartAreaFibID As enuChartArea, lPriceScale As Integer, fX As Single

        Dim oOTIndicator As INSCalculations

        For lTerm = enuTerm.enuTermShort To enuTerm.enuTermLong

            If goPatternMgr.FibonacciEnabled(lTerm) = True Then

                Select Case lTerm
                    Case enuTerm.enuTermShort
                        lChartAreaFibID = enuChartArea.enuChartAreaFibST
                        sChartAreaName = "S"
                    Case enuTerm.enuTermMedium
                        lChartAreaFibID = enuChartArea.enuChartAreaFibMT
                        sChartAreaName = "M"
                    Case enuTerm.enuTermLong
                        lChartAreaFibID = enuChartArea.enuChartAreaFibLT
                        sChartAreaName = "L"
                End Select

                ' Left edge of this term's area plus one pixel. The bracket's parts sit 3 to 8
                ' pixels to the right of it.
                fX = matScales(lChartAreaFibID).tDevScale.fOriginX + 1 * mfOnePixelSizeX

                ' Each term gets its own pivot-point calculation. Its first two integer arrays are
                ' fed into the retracement call.
                oOTIndicator = moDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, lTerm, fHighs)

                Dim lL1 As Integer()
                Dim lH1 As Integer()

                lL1 = oOTIndicator.ArrayIntegerData(0)
                lH1 = oOTIndicator.ArrayIntegerData(1)

                Dim fFibo23() As Single, fFibo38() As Single, fFibo50() As Single, fFibo62() As Single, fFib100() As Single

                Dim objIndi As VTIndi110.CIndicatorLib = New VTIndi110.CIndicatorLib()
                ' The parentheses pass the high and low arrays by value, so the call cannot
                ' replace the data object's arrays. Of each output array, only the value at
                ' lEndRec is used.
                If objIndi.indFibonacciRetracements(lStartRec, moDP.NumRec, (moDP.ArrHigh), (moDP.ArrLow), lL1, lH1, fFibo23, fFibo38, fFibo50, fFibo62, fFib100) Then


                    ' fAlignmentY holds the device Y of the 23 level, which forms the top end of
                    ' the bracket. lAlignmentX is written but not used for placement.
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, fFibo23(lEndRec), lAlignmentX, fAlignmentY)
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, fFibo38(lEndRec), lAlignmentX, fFibLevel38)
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, fFibo50(lEndRec), lAlignmentX, fFibLevel50)
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, fFibo62(lEndRec), lAlignmentX, fFibLevel62)
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, fFib100(lEndRec), lAlignmentX, fFibLevel100)

                    ' Draws only when the span from the 23 level to the 38 level overlaps the area
                    ' vertically. An end outside the area is then pulled to the edge it crossed.
                    If fAlignmentY < fMinY And fFibLevel38 > fMaxY Then
                        If fAlignmentY <= fMaxY Then fAlignmentY = fMaxY
                        If fFibLevel38 >= fMinY Then fFibLevel38 = fMinY

                        ' Vertical stroke 5 pixels right of fX, joining the 23 and 38 levels after
                        ' clamping.
                        moPicture.Line((0), fX + 5 * mfOnePixelSizeX, fAlignmentY, fX + 5 * mfOnePixelSizeX, fFibLevel38, lColor)
                        ' An end tick (3 to 8 pixels) is drawn only for an end that was not
                        ' clamped, so a bracket cut by the area edge shows no tick there.
                        If fAlignmentY <> fMaxY Then moPicture.Line((0), fX + 3 * mfOnePixelSizeX, fAlignmentY, fX + 8 * mfOnePixelSizeX, fAlignmentY, lColor)
                        If fFibLevel38 <> fMinY Then moPicture.Line((0), fX + 3 * mfOnePixelSizeX, fFibLevel38, fX + 8 * mfOnePixelSizeX, fFibLevel38, lColor)
                        ' The 62, 50 and 100 levels get a tick only when they lie strictly inside
                        ' the area.
                        If fFibLevel62 < fMinY And fFibLevel62 > fMaxY Then
                            moPicture.Line((0), fX + 3 * mfOnePixelSizeX, fFibLevel62, fX + 8 * mfOnePixelSizeX, fFibLevel62, lColor)
                        End If
                        If fFibLevel50 < fMinY And fFibLevel50 > fMaxY Then
                            moPicture.Line((0), fX + 3 * mfOnePixelSizeX, fFibLevel50, fX + 8 * mfOnePixelSizeX, fFibLevel50, lColor)
                        End If
                        If fFibLevel100 < fMinY And fFibLevel100 > fMaxY Then
                            moPicture.Line((0), fX + 3 * mfOnePixelSizeX, fFibLevel100, fX + 8 * mfOnePixelSizeX, fFibLevel100, lColor)
                        End If

                        'now separate text into the label, and values

                        If fAlignmentY - (moPicture.TextHeight(sChartAreaName) + 2 * mfOnePixelSizeX) > fMaxY Then
                            ' The term letter (S, M or L) goes above the top end when one text
                            ' height plus 2 pixels fits under fMaxY. Otherwise it goes below the
                            ' 38 level if there is room above fMinY. If neither fits, no label is
                            ' drawn.
                            moPicture.Text((sChartAreaName), fX, fAlignmentY - (moPicture.TextHeight(sChartAreaName) + 2 * mfOnePixelSizeX), 12 * mfOnePixelSizeX, moPicture.TextHeight(sChartAreaName) + 2 * mfOnePixelSizeX, lColor, moFont, enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatBottom)
                        ElseIf fFibLevel38 + (moPicture.TextHeight(sChartAreaName) + 2 * mfOnePixelSizeX) < fMinY Then
                            moPicture.Text((sChartAreaName), fX, fFibLevel38 + 2 * mfOnePixelSizeX, 12 * mfOnePixelSizeX, moPicture.TextHeight(sChartAreaName) + 2 * mfOnePixelSizeX, lColor, moFont, enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatBottom)
                        End If

                    End If
                End If
                ' Releases the calculation before the next term requests its own.
                oOTIndicator = Nothing
            End If

        Next lTerm

    End Sub
#End Region

#Region "DrawEarnings..."

    ''' <summary>
    ''' Draws one "$" marker near the top-right corner of the price area for US stocks when earnings
    ''' marking is on. Although it loops from lStartRec to lEndRec, only the iteration with nJ =
    ''' lEndRec draws anything.
    ''' </summary>
    Private Sub DrawEarnings(ByVal lStartRec As Integer, ByVal lEndRec As Integer)
        'mark earnings on a chart in the price area with a currency sign "$"
        Dim fX As Single, fY As Single

        Dim fWidth As Single, fHeight As Single, sTemp As String, nJ As Integer

        Dim lX As Single, lY As Single, lCX As Single, lCY As Single

        ' Cleared first, so switching marking off or moving to a non-stock or non-US symbol
        ' removes an old marker.
        moPicture.ClearBuffer(mlEarningsBuffer)

        If mbMarkEarnings = False Then Exit Sub

        If moDP Is Nothing Then Exit Sub
        If moDP.NumRec <= 0 Then Exit Sub
        If moDP.SymbolType <> enuSymbolType.enuSymbolTypeStock Then Exit Sub
        If moDP.Country <> "US" Then Exit Sub

        moPicture.EnableBuffer(mlEarningsBuffer, True, mlBarScale)

        sTemp = "$"

        ' Sets bold on the shared font object, so text drawn with moFont afterwards is also bold.
        moFont.Bold = True

        For nJ = lStartRec To lEndRec

            If (nJ = lEndRec) Then
                ' Adds the day count with its sign: 3 days gives "$+3", -2 gives "$-2", and 0
                ' leaves just "$".
                If mnDaysToEarnings > 0 Then
                    sTemp = sTemp & "+" & mnDaysToEarnings
                ElseIf mnDaysToEarnings < 0 Then
                    sTemp = sTemp & mnDaysToEarnings
                End If
                ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + 1, lCX, lCY)
                fWidth = moPicture.TextWidthEx(sTemp, moFont)
                fHeight = moPicture.TextHeightEx(sTemp, moFont)
                If nJ = lEndRec Then
                    ' In this method fX holds a vertical device value and fY a horizontal one. The
                    ' text sits one text height inside the edge at originY + height and starts 1.5
                    ' text widths left of the right edge. With a 20-unit-wide label, it starts 30
                    ' units in and ends 10 short of the edge.
                    fX = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + fHeight
                    fY = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth - 1.5 * fWidth
                Else
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, (moDP.ArrTBO(nJ)), (moDP.ArrHigh(nJ)), fY, fX)
                    fX = fX - 1.5 * fHeight
                    fY = fY - 2 * OnePixelSizeX
                End If

                ' Converts the device position back to time/price coordinates, because the text is
                ' drawn in the price area's user scale.
                ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, fY, fX, lY, lX)

                ' The marker is drawn only when the whole text box fits inside the price area on
                ' both axes.
                If fY > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX Then
                    If fY + fWidth < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth Then
                        If fX + fHeight < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY Then
                            If fX > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight Then
                                moPicture.Text((sTemp), lY, lX, fWidth, fHeight, (mlColorText), moFont, enuTextFormat.enuTextFormatLeftTop)
                            End If
                        End If
                    End If
                End If
            End If
        Next nJ

    End Sub

#End Region

#Region "DrawTradeScope..."

    ''' <summary>
    ''' Shades trade-scope probability bands to the right of a weekly start record and prints each
    ''' band's percentage, then writes the scope description. Callers receive the shaded area's
    ''' edges in the mf...ScopePos fields. nRec &gt; 0 selects the start from that chart record; 0
    ''' or less uses the latest week.
    ''' </summary>
    Private Sub DrawTradeScope(ByVal sScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nRec As Integer)
        Dim objResult As CTradeScopeResult, bValidResult As Boolean
        Dim dtTemp1 As Date, dTemp1 As Single, dTemp2 As Single
        Dim dTemp3 As Single, dTemp4 As Single, sResult As String, dFontWidth As Single, dFontHeight As Single
        Dim dStartDate As Single, dEndDate As Single, dTPC As Single, lTop As Single, lLeft As Single, lBottom As Single, lRight As Single
        Dim nR As Single, nG As Single, nB As Single, oColor As System.Drawing.Color, lColor As Integer, dEndBoundary As Single
        Dim lStartRec As Integer, lEndRec As Integer, objDPWeekly As ZenveLor.CNSDPBase
        Dim dtTemp2 As Date, dtTemp3 As Date, dtTemp4 As Date
        Dim nIndex As Integer

        Dim lOldColorDivider As Integer

        ' Saved before drawing so the boundary lines use the divider colour.
        lOldColorDivider = mlColorDivider

        'Initialize to empty frame
        mfLeftScopePos = 0
        ' Zeroed first, so any early exit reports an empty scope frame.
        mfRightScopePos = 0
        mfTopScopePos = 0
        mfBottomScopePos = 0

        ' These two exits come before ClearBuffer, so the previous trade-scope drawing stays on
        ' screen. With crosshairs on and no record given under the TradeScope2 authorization, the
        ' old scope is kept.
        If goSecurity.AuthorizedTradeScope2() = True Then
            If mbCrosshairs = True And nRec < 0 Then Exit Sub
        End If


        If goSecurity.AuthorizedTradeScope = False Then Exit Sub

        moPicture.ClearBuffer(mlTradeScopeBuffer)

        If sScope Is Nothing Then Exit Sub
        If sScope.Length = 0 Then Exit Sub
        If sScope = "None" Then Exit Sub

        If moDP Is Nothing Then Exit Sub

        If moDP.NumRec <= 0 Then Exit Sub
        If moDP.Period.TimeBased = False Then Exit Sub

        ' Results are always computed on a one-week series. A weekly chart with compression 1 is
        ' used directly; any other chart asks its data object for a weekly series.
        If moDP.Periodicity = enuPeriodicity.enuPeriodWeekly And moDP.Compression = 1 Then
            objDPWeekly = moDP
        Else
            objDPWeekly = moDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodWeekly, 1)
        End If

        Dim bLiveChart As Boolean
        bLiveChart = (goGlobals.Mode = enuMode.REAL_MODE Or goGlobals.Mode = enuMode.Intraday)
        ' In the weekly case the chart record is also the weekly index. Otherwise the weekly
        ' record is found by the chart record's date.
        If nRec > 0 Then
            If moDP.Periodicity = enuPeriodicity.enuPeriodWeekly And moDP.Compression = 1 Then
                lStartRec = nRec
            Else
                lStartRec = objDPWeekly.FindRecordByDate(moDP.Date(nRec))
            End If
        Else
            ' Without a record, live modes (REAL_MODE, Intraday) start from the week holding
            ' OT_Now and other modes from the week of the last chart bar. A missing week ends the
            ' method.
            If bLiveChart = True Then
                'set start rec to the top record
                lStartRec = objDPWeekly.FindRecordByDate(goGlobals.OT_Now)
                If lStartRec < 0 Then
                    Exit Sub
                End If
            Else
                'set start rec to the top record
                lStartRec = objDPWeekly.FindRecordByDate(moDP.Date(moDP.NumRec - 1))
                If lStartRec < 0 Then
                    Exit Sub
                End If
            End If

        End If

        ' bValidResult selects between drawing the bands and drawing only the description with a
        ' zero sample count.
        bValidResult = goTradeScopeMgr.GetResults(objDPWeekly, sScope, bSymbol, lStartRec, objResult)

        moPicture.EnableBuffer(mlTradeScopeBuffer, True, mlBarScale)

        If bValidResult Then
            If objResult.PriceBoundaries Is Nothing Then
                Exit Sub
            End If
            If objResult.Probabilities Is Nothing Then
                Exit Sub
            End If

            'Calculate the endrec of the indicator
            If moDP.Periodicity = enuPeriodicity.enuPeriodWeekly And moDP.Compression = 1 Then
                ' In the weekly case start and end are both the start record's TBO plus 1, and
                ' Outlook bars extend the range directly.
                dEndDate = moDP.TBO(lStartRec) + 1
                dStartDate = dEndDate
                lEndRec = objResult.Outlook
            Else
                ' Both the live and non-live branches use the last weekly date when no record is
                ' given.
                If nRec > 0 Then
                    dtTemp1 = objDPWeekly.Date(lStartRec)
                ElseIf bLiveChart = True Then
                    dtTemp1 = objDPWeekly.Date(objDPWeekly.NumRec - 1)
                Else
                    dtTemp1 = objDPWeekly.Date(objDPWeekly.NumRec - 1)
                End If
                If moDP.FindRecordByDate(dtTemp1) < 0 Then
                    Exit Sub
                End If

                ' The range begins at the chart bar whose date matches the weekly start date.
                ' dEndDate is one bar later.
                dStartDate = moDP.TBO(moDP.FindRecordByDate(dtTemp1))
                dEndDate = dStartDate + 1
                If dStartDate < 0 Then Exit Sub
                If objDPWeekly.NumRec < 2 Then Exit Sub

                dtTemp2 = dtTemp1
                ' Steps Outlook trading periods forward in the weekly calendar to find the outlook
                ' end date.
                For nIndex = 0 To objResult.Outlook - 1
                    dtTemp2 = CType(objDPWeekly, ZenveLor.COTDPBase).TradePeriodPC.NextTradeDate(dtTemp2)
                Next nIndex

                ' Both dates are clamped to the chart's date bounds before counting chart bars
                ' between them.
                moDP.TradePeriodPC.GetDateBounds(dtTemp3, dtTemp4)

                If dtTemp1 < dtTemp3 Then dtTemp1 = dtTemp3
                If dtTemp2 > dtTemp4 Then dtTemp2 = dtTemp4

                'if MD is behind thirty min, then the numtradebars between will fail
                lEndRec = (moDP.TradePeriodPC.NumTradeBarsBetween(dtTemp1, dtTemp2))
            End If

            ' Worked example: start TBO 100, so dEndDate 101; 5 bars between the dates gives 101 +
            ' 5 + 0.5 = 106.5. The half bar extends the shading to the bar edge.
            dEndBoundary = dEndDate + (lEndRec) + 0.5

            If dEndBoundary < 0 Then Exit Sub

            'Draw the range
            If dEndBoundary <= dStartDate Then Exit Sub

            Dim objColors() As System.Drawing.Color

            'Initialize the colors
            ReDim objColors(2)
            ' FromArgb reads each integer as a full ARGB value: index 0 is the low colour, 1 the
            ' middle and 2 the high.
            objColors(0) = System.Drawing.Color.FromArgb(nLowColor)
            objColors(1) = System.Drawing.Color.FromArgb(nMiddleColor)
            objColors(2) = System.Drawing.Color.FromArgb(nHighColor)

            ' Converts the area's device corners to time/price. lLeft and lRight bound the shading
            ' horizontally. lBottom is the price at device Y originY + height + 1 and later caps
            ' each band's upper price.
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, lLeft, dTemp2)
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + 1, lRight, lBottom)

            ' Keeps the shaded range within half a bar of the visible time span; an empty result
            ' exits.
            If dEndBoundary > lRight + 0.5 Then dEndBoundary = lRight + 0.5
            If dStartDate < lLeft - 0.5 Then dStartDate = lLeft - 0.5
            If dEndBoundary < dStartDate Then Exit Sub

            With matScales(enuChartArea.enuChartAreaPrice)
                ' One band per probability. Band nIndex runs from boundary nIndex-1 to boundary
                ' nIndex, and its text is Probabilities(nIndex) / 100 in "0%" format (37 becomes
                ' "37%").
                For nIndex = 0 To objResult.Probabilities.Length - 1
                    'Calculate the price range
                    If nIndex > 0 Then
                        dTemp1 = objResult.PriceBoundaries(nIndex - 1)
                    Else
                        ' The first band has no lower boundary, so one spacing is extrapolated
                        ' below. For boundaries 10, 12, 14 it gets 8. With a single boundary, the
                        ' scale's minimum is used instead.
                        If objResult.PriceBoundaries.Length > 1 Then
                            dTemp1 = objResult.PriceBoundaries(0) - (objResult.PriceBoundaries(1) - objResult.PriceBoundaries(0))
                        Else
                            dTemp1 = .tUserScale.fOriginY
                        End If
                        ' The first band's lower-left corner sets the left and top scope
                        ' positions.
                        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, dStartDate, dTemp1, dTemp3, dTemp4)
                        mfLeftScopePos = dTemp3
                        mfTopScopePos = dTemp4
                    End If
                    ' Past the last boundary, one spacing is extrapolated above (14 + 2 = 16 in
                    ' the example above), or the scale's maximum is used with a single boundary.
                    ' That corner sets the right and bottom scope positions.
                    If nIndex < objResult.PriceBoundaries.Length Then
                        dTemp2 = objResult.PriceBoundaries(nIndex)
                    Else
                        If objResult.PriceBoundaries.Length > 1 Then
                            dTemp2 = objResult.PriceBoundaries(objResult.PriceBoundaries.Length - 1) + (objResult.PriceBoundaries(objResult.PriceBoundaries.Length - 1) - objResult.PriceBoundaries(objResult.PriceBoundaries.Length - 2))
                        Else
                            dTemp2 = .tUserScale.fOriginY + .tUserScale.fHeight
                        End If

                        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, dEndBoundary, dTemp2, dTemp3, dTemp4)
                        mfRightScopePos = dTemp3
                        mfBottomScopePos = dTemp4
                    End If


                    'Calculate the text
                    sResult = Format$(CType(objResult.Probabilities(nIndex) / 100, Single), "0%")

                    'Calculate the text position
                    dFontWidth = moPicture.TextWidthEx((sResult), moFont)
                    dFontHeight = moPicture.TextHeightEx((sResult), moFont)
                    ' The percentage is centred on the band's mid price, moved up half a font
                    ' height and 2 pixels right in device units, then converted back. lTop
                    ' receives the user X and dTPC the user Y.
                    dTPC = (dTemp2 + dTemp1) / 2
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, dStartDate, dTPC, dTemp3, dTemp4)
                    dTemp4 = dTemp4 - (dFontHeight / 2)
                    dTemp3 = dTemp3 + OnePixelSizeX * 2
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, dTemp3, dTemp4, lTop, dTPC)

                    ' Clamping happens after the text position is taken, so the label stays
                    ' centred on the unclamped band.
                    If dTemp1 < .tUserScale.fOriginY Then dTemp1 = .tUserScale.fOriginY

                    'bound at last coordinate
                    If dTemp2 > lBottom Then
                        dTemp2 = lBottom
                    End If

                    ' Blends the band colour by probability p. At p >= high value it is the high
                    ' colour. Between the high and middle values it moves linearly to the middle
                    ' colour, and between middle and low it moves on to the low colour. For
                    ' example, with high 60, middle 40 and p 50, it is halfway between the high
                    ' and middle colours.
                    If dTemp2 > dTemp1 Then
                        'Draw the color
                        nR = objColors(2).R + (CInt(objColors(1).R) - objColors(2).R) * Math.Min(Math.Max(0, fHighColorValue - objResult.Probabilities(nIndex)), fHighColorValue - fMiddleColorValue) / (fHighColorValue - fMiddleColorValue) + (CInt(objColors(0).R) - objColors(1).R) * Math.Min(fMiddleColorValue - fLowColorValue, Math.Max(fMiddleColorValue - objResult.Probabilities(nIndex), 0)) / (fMiddleColorValue - fLowColorValue)
                        nB = objColors(2).B + (CInt(objColors(1).B) - objColors(2).B) * Math.Min(Math.Max(0, fHighColorValue - objResult.Probabilities(nIndex)), fHighColorValue - fMiddleColorValue) / (fHighColorValue - fMiddleColorValue) + (CInt(objColors(0).B) - objColors(1).B) * Math.Min(fMiddleColorValue - fLowColorValue, Math.Max(fMiddleColorValue - objResult.Probabilities(nIndex), 0)) / (fMiddleColorValue - fLowColorValue)
                        nG = objColors(2).G + (CInt(objColors(1).G) - objColors(2).G) * Math.Min(Math.Max(0, fHighColorValue - objResult.Probabilities(nIndex)), fHighColorValue - fMiddleColorValue) / (fHighColorValue - fMiddleColorValue) + (CInt(objColors(0).G) - objColors(1).G) * Math.Min(fMiddleColorValue - fLowColorValue, Math.Max(fMiddleColorValue - objResult.Probabilities(nIndex), 0)) / (fMiddleColorValue - fLowColorValue)
                        ' The blend never leaves the range of the input channels, so the Byte
                        ' conversion keeps it within 0 to 255.
                        oColor = System.Drawing.Color.FromArgb(255, CType(nR, Byte), CType(nG, Byte), CType(nB, Byte))
                        lColor = oColor.ToArgb
                        lColor = VelnoMex.CUtility.ReverseColor(lColor)
                        ' Shades the band from (start, lower price) to (end, upper price) using
                        ' drawing style 38.
                        moPicture.Line((38), dStartDate, dTemp1, dEndBoundary, dTemp2, lColor)
                    End If

                    'Draw the sigma line
                    If nIndex < objResult.PriceBoundaries.Length Then
                        ' Each boundary inside the visible price range is also drawn as a
                        ' horizontal line in the saved divider colour.
                        If objResult.PriceBoundaries(nIndex) <= .tUserScale.fOriginY + .tUserScale.fHeight Then
                            If objResult.PriceBoundaries(nIndex) > .tUserScale.fOriginY Then
                                moPicture.Line((0), dStartDate, objResult.PriceBoundaries(nIndex), dEndBoundary, objResult.PriceBoundaries(nIndex), lOldColorDivider)
                            End If
                        End If
                    End If

                    'Draw the concentration text
                    If dTemp3 > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX Then
                        ' The percentage is drawn only when its box fits in the price area and its
                        ' Y lies within the band's clamped price range.
                        If dTemp3 + dFontWidth < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth Then
                            If dTemp4 + dFontHeight < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY Then
                                If dTemp4 > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight Then
                                    If dTPC < dTemp2 Then
                                        If dTPC + dFontHeight > dTemp1 Then
                                            moPicture.Text((sResult), (lTop), dTPC, dFontWidth, dFontHeight, (mlColorText), moFont, enuTextFormat.enuTextFormatLeftTop)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next nIndex
            End With

            ' The "\n" in a Visual Basic string literal is two characters, a backslash and an n,
            ' not a line break. The text is passed through TL before it is measured and drawn.
            sResult = sScope + "\n" + IIf(objResult.SymbolRun, "Symbol", "Global") + " (" + CType(objResult.NumSamples, String) + ")"
            sResult = TL(sResult)
        Else
            ' Without results, the description is anchored at the start week's high. With results,
            ' dTemp2 still holds the last band's clamped upper price.
            dTemp2 = objDPWeekly.High(lStartRec)
            sResult = sScope + "\n" + IIf(moTemplate.SymbolTradeScope = True Or bSymbol = True, "Symbol", "Global") + " (0)"
            sResult = TL(sResult)
        End If

        'Draw the description text
        dFontWidth = moPicture.TextWidthEx((sResult), moFont)
        dFontHeight = moPicture.TextHeightEx((sResult), moFont)
        ' The description sits one font height above its anchor and 2 pixels right of the start,
        ' and is drawn only if it fits inside the price area.
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, dStartDate, CDbl(dTemp2), dTemp3, dTemp4)
        dTemp4 = dTemp4 - dFontHeight
        dTemp3 = dTemp3 + OnePixelSizeX * 2
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, dTemp3, dTemp4, lTop, dTPC)

        If dTemp3 > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX Then
            If dTemp3 + dFontWidth < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth Then
                If dTemp4 + dFontHeight < matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY Then
                    If dTemp4 > matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight Then
                        moPicture.Text((sResult), (lTop), dTPC, dFontWidth, dFontHeight, (mlColorText), moFont, enuTextFormat.enuTextFormatLeftTop)
                    End If
                End If
            End If
        End If

        ' Overwrites the bottom scope position set in the loop with the device Y of the
        ' description text (dTPC).
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, dEndBoundary, dTPC, dTemp3, dTemp4)
        mfBottomScopePos = dTemp4

    End Sub

#End Region

#Region "Private DrawPriceScale Methods..."

    ''' <summary>
    ''' Rounds a raw label step up to 2, 5 or 10 times a power of ten. fPriceDiff is ByRef, so the
    ''' caller gets the new step back, and the return value is the matching number format. A step of
    ''' 0 or less returns "0" with the step unchanged.
    ''' </summary>
    Private Function DeterminePriceFormat(ByVal fMax As Single, ByRef fPriceDiff As Double) As String
        If fPriceDiff <= 0 Then Return "0"

        Dim nExp As Integer, sFormat As String

        ' Steps from 1 to 10 keep nExp at 0. Other steps are scaled to a mantissa: 0.037 gives
        ' Log10 -1.43, Fix -1, then -2, so the mantissa is 3.7 with format "0.00".
        If fPriceDiff < 1 Or fPriceDiff > 10 Then
            nExp = Fix(Math.Log10(fPriceDiff))
            If nExp <= 0 Then nExp = nExp - 1
            fPriceDiff = fPriceDiff / 10 ^ nExp
        End If
        sFormat = TIIf(nExp < 0, "0." & New String("0", Math.Abs(nExp)), "0")

        ' Mantissa below 2 becomes 2, from 2 up to 5 becomes 5, and anything else becomes 10.
        ' Examples: 3.7 at exponent -2 gives 0.05; 0.5 scales to 5 at exponent -1, giving 1 with
        ' format "0"; 250 gives 500.
        If fPriceDiff < 2 Then
            fPriceDiff = 2 * 10 ^ nExp
        ElseIf fPriceDiff >= 2 And fPriceDiff < 5 Then
            fPriceDiff = 5 * 10 ^ nExp
        Else
            fPriceDiff = 10 * 10 ^ nExp
            sFormat = TIIf(nExp + 1 < 0, "0." & New String("0", Math.Abs(nExp + 1)), "0")
        End If

        ' When the integer part of the maximum has more than 5 digits (123456, for example), a
        ' thousands-grouping pattern is put in front of the format.
        If Len(Format$(Fix(fMax), "0")) > 5 Then sFormat = "#,###,###,###,##" & sFormat

        DeterminePriceFormat = sFormat
    End Function


    ''' <summary>
    ''' Draws the price scale, choosing log or linear, and returns the widest label width seen so
    ''' far. mfMaxPriceScaleWidth only ever grows here and keeps its value across calls.
    ''' </summary>
    Private Function DrawPriceScale(ByVal bDraw As Boolean, ByVal bCurrentPrice As Boolean, ByVal fHeight As Single, ByVal fMin As Single, ByVal fMax As Single, ByVal fClosePrice As Single, ByVal bCurrentBarVisible As Boolean) As Single
        Dim fFontHeight As Single, bLogScale As Boolean, fMaxWidth As Single, nFormat As enuTextFormat

        If moPicture Is Nothing Then Exit Function

        ' A current-price-only call keeps the existing labels and grid and redraws only the second
        ' scale buffer.
        If bCurrentPrice = False Then
            moPicture.ClearBuffer(mlPriceScaleBuffer)
            moPicture.ClearBuffer(mlPriceGridBuffer)
        End If

        moPicture.ClearBuffer(mlPriceScaleBuffer2)

        ' Measured on a sample of digits and separators, so every label uses the same height.
        fFontHeight = moPicture.TextHeight("0123456789.,")

        nFormat = enuTextFormat.enuTextFormatRight Or enuTextFormat.enuTextFormatVCenter Or TIIf(mbScaleAtLeft = True, enuTextFormat.enuTextFormatLeft, enuTextFormat.enuTextFormatRight)

        ' On any of these exits the function returns 0 and mfMaxPriceScaleWidth is left as it was:
        ' a chart too narrow, a scale too low (its device height runs upwards, so it is negative),
        ' no font, no price range.
        If (matScales(enuChartArea.enuChartAreaZMin).tDevScale.fWidth < mfSMALLESTWIDTH) Or (Math.Abs(matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fHeight) < 75) Or (fFontHeight = 0) Or (fMax <= fMin) Then Exit Function

        ' Log scale needs a ratio above 10: a range of 5 to 80 qualifies. A negative minimum
        ' compares fMax itself with 10, and a minimum of 0 always gives linear.
        If fMin > 0 Then
            bLogScale = (fMax / fMin > 10)
        ElseIf fMin < 0 Then
            bLogScale = (fMax / 1 > 10)
        Else
            bLogScale = False
        End If

        ' The data range alone is not enough; the price area must also be set to log scale.
        If matScales(enuChartArea.enuChartAreaPrice).bLogScale = True And bLogScale = True Then
            fMaxWidth = DrawPriceScaleLog(bDraw, bCurrentPrice, fHeight, fFontHeight, nFormat, fMin, fMax, fClosePrice, bCurrentBarVisible)
        Else
            fMaxWidth = DrawPriceScaleLinear(bDraw, bCurrentPrice, fHeight, fFontHeight, nFormat, fMin, fMax, fClosePrice, bCurrentBarVisible)
        End If

        If fMaxWidth > mfMaxPriceScaleWidth Then mfMaxPriceScaleWidth = fMaxWidth
        ' Warning marks are drawn only on a full draw when the current bar is off screen.
        If bDraw = True And bCurrentPrice = False And bCurrentBarVisible = False And mbDisplayWarningMarks = True Then
            DrawPriceScaleBumbleBee(fMin, fMax, fClosePrice)
        End If

        Dim fMaxWidth2 As Single

        ' The current-price label can widen the scale too.
        If bCurrentPrice Then
            fMaxWidth2 = DrawPriceScaleCurrent(bDraw, fFontHeight, nFormat, fMin, fMax, fClosePrice, bCurrentBarVisible)
            If fMaxWidth2 > mfMaxPriceScaleWidth Then mfMaxPriceScaleWidth = fMaxWidth2
        End If

        DrawPriceScale = mfMaxPriceScaleWidth

    End Function

    ''' <summary>
    ''' Labels are at least two font heights apart. The step comes from DeterminePriceFormat, and
    ''' labels are drawn from the top of the range downward. Returns the widest label, or 0 on an
    ''' early exit.
    ''' </summary>
    Private Function DrawPriceScaleLinear(ByVal bDraw As Boolean, ByVal bCurrentPrice As Boolean, ByVal fHeight As Single, ByVal fFontHeight As Single, ByVal nFormat As enuTextFormat, ByVal fMin As Single, ByVal fMax As Single, ByVal fClosePrice As Single, ByVal bCurrentBarVisible As Boolean) As Single
        'Draw a linear price scale (the scale is scaled to minutype items in the price area, and spaced by twice this size)

        Dim nNumItems As Integer
        Dim fY As Double, fPriceDiff As Double, fCurY As Double, fMaxWidth As Double, fWidth As Double
        Dim sFormat As String

        'Caclulate the largest size price item presented
        'Caclulate the best setting for the number of price items
        nNumItems = fHeight / (fFontHeight * 2)
        ' The assignment above rounds to an Integer with banker's rounding: 300 / (12 * 2) = 12.5
        ' gives 12 items. Fewer than one item draws nothing.
        If nNumItems < 1 Then Exit Function

        ' DeterminePriceFormat replaces this raw step with its rounded value.
        fPriceDiff = (fMax - fMin) / nNumItems
        sFormat = DeterminePriceFormat(fMax, fPriceDiff)

        'round down to nearest priceinterval
        fCurY = fPriceDiff * Fix(fMax / fPriceDiff)

        'apparently not enough room
        If fCurY - fPriceDiff >= fCurY Then Exit Function

        'there should be at least one item showing
        Do While fCurY - fPriceDiff / 4 > fMin
            ' Starts at the multiple of the step truncated toward zero from fMax, and stops once a
            ' label comes within a quarter step of fMin. Example: range 100 to 150 with step 10
            ' draws 150 down to 110, but not 100.
            fWidth = DrawPriceScaleItem(bDraw, bCurrentPrice, fMin, fMax, True, fCurY, fFontHeight, nFormat, sFormat)
            If fWidth > fMaxWidth Then fMaxWidth = fWidth
            fCurY = fCurY - fPriceDiff
        Loop
        DrawPriceScaleLinear = fMaxWidth
    End Function

    ''' <summary>
    ''' Formats one label, returns its text width, and draws it only on a full draw. It also draws
    ''' the label's tick and, when the grid is shown, its grid line.
    ''' </summary>
    Private Function DrawPriceScaleItem(ByVal bDraw As Boolean, ByVal bCurrentPrice As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByVal bDrawLabel As Boolean, ByVal fLabel As Single, ByVal fFontHeight As Single, ByVal nFormat As enuTextFormat, ByVal sFormat As String) As Single
        Dim fOffsetY As Single, sTemp As String

        ' Padded with a space on each side, so the measured width includes margins.
        sTemp = " " & Format$(fLabel, sFormat) & " "
        Dim fWidth As Single
        fWidth = moPicture.TextWidth(sTemp)

        If bDraw = True And bCurrentPrice = False Then
            ' The label is centred on its price by an offset from PixelOffsetY for half the font
            ' height. It is drawn only when the shifted text stays within fMin and fMax.
            fOffsetY = PixelOffsetY(enuChartArea.enuChartAreaPriceScale, -fFontHeight / 2, Fix(fLabel))
            ' Enabled on every item, because the grid step below enables a different buffer.
            moPicture.EnableBuffer(mlPriceScaleBuffer, True, mlPriceScale)
            If fLabel - fOffsetY >= fMin And fLabel + fOffsetY <= fMax And bDrawLabel = True Then
                moPicture.Text((sTemp), 0, fLabel + fOffsetY, matScales(enuChartArea.enuChartAreaSeparator1).tDevScale.fWidth, Math.Abs(matScales(enuChartArea.enuChartAreaSeparator1).tDevScale.fHeight), mlColorText, moFont, nFormat)
            End If
            ' The tick is 2 pixels long, expressed as a fraction of the separator width; a zero
            ' width skips it. It runs inward from x = 1 when the scale is on the left, otherwise
            ' from x = 0.
            If matScales(enuChartArea.enuChartAreaSeparator1).tDevScale.fWidth > 0 Then
                If mbScaleAtLeft = True Then
                    moPicture.Line((0), 1, fLabel, 1 - 2 * mfOnePixelSizeX / matScales(enuChartArea.enuChartAreaSeparator1).tDevScale.fWidth, fLabel, mlColorText)
                Else
                    moPicture.Line((0), 0, fLabel, 2 * mfOnePixelSizeX / matScales(enuChartArea.enuChartAreaSeparator1).tDevScale.fWidth, fLabel, mlColorText)
                End If
            End If
            If mbShowGrid = True Then
                ' The grid line spans the whole grid scale, from 0 to 1, at the label's price.
                moPicture.EnableBuffer(mlPriceGridBuffer, True, mlPriceGridScale)
                moPicture.Line((0), 0, fLabel, 1, fLabel, (mlColorGrid))
            End If
        End If

        ' Returned even when nothing was drawn, so measuring passes (bDraw False) still get the
        ' label width.
        DrawPriceScaleItem = fWidth
    End Function

#End Region

#End Region

#Region "PIC2VI..."
#End Region

#Region "Private Methods..."


#End Region


#Region "Chart Options..."
#End Region

#Region "ContainerFunctions"
#End Region

#Region "IDisposable Support"
#End Region
End Class
