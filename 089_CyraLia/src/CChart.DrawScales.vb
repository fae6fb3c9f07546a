' Draws the chart's scale areas and the overlays around them. These are a price scale with decade
' labels and minor ticks, a tag showing the current price, a striped band along the price scale,
' the date axis, the volume label, the history marker and the row of lock buttons. Each drawing
' routine first selects a target with moPicture.EnableBuffer, then places items in a chart area's
' scale from matScales, converting between user and device units with ConvertCoordinates and the
' PixelOffset helpers. Most routines return a text width or height so the caller can size the
' scale areas. With bDraw False they only measure. DrawDateScale asks GetPCForDateScale for a
' label timeframe, walks the labels from the last visible bar backward, and formats each one with
' FormatDateLabel.
Imports System.Math
Imports ZenveLor
Imports ZenveLor.modConstants
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain

Public Partial Class CChart
    Implements IGalmeLia
    Implements IOTGraph
    Implements IOTDataNotify
    Implements IOTAnalyzeNotify
    Implements IOTPicture
    Implements IOTGraphManager
    Implements IOTGraphNotify
    Implements IDisposable

    ''' <summary>
    ''' Walks the price range one power-of-ten step at a time. Labels are placed at whole multiples
    ''' of the current step, and the step is recomputed after each advance, so it grows by ten
    ''' whenever a power of ten is crossed. The return value is the widest label width measured by
    ''' DrawPriceScaleItem, or 0 if no value reached fMin.
    ''' </summary>
    Private Function DrawPriceScaleLog(ByVal bDraw As Boolean,
                                    ByVal bCurrentPrice As Boolean,
                                    ByVal fHeight As Single,
                                    ByVal fFontHeight As Single,
                                    ByVal nFormat As enuTextFormat,
                                    ByVal fMin As Single,
                                    ByVal fMax As Single,
                                    ByVal fClosePrice As Single,
                                    ByVal bCurrentBarVisible As Boolean) As Single
        Dim fLogBase As Single
        Dim fLogStep As Single
        Dim lStep As Integer
        Dim lModStep As Integer
        Dim lIndex As Integer
        Dim lLength As Integer

        Dim fValue As Single
        Dim fTextWidth As Single
        Dim fMaxTextWidth As Single
        Dim bPaintText As Boolean
        Dim fOriginY As Single
        Dim fPixelSize As Single

        Dim fPixelSize80 As Single
        Dim fPixelSize50 As Single

        ' log base
        fLogBase = fMin

        ' step interval
        fLogStep = 10 ^ Fix(Log(Abs(fMin)) / Log(10))

        ' Worked example with fMin 37: Log(37)/Log(10) is 1.57, Fix gives 1, so the step is 10.
        ' The base is 10 × Fix(36.63 / 10) = 30. That is just below fMin, so the first pass only
        ' draws minor ticks, and labelling starts at 40.
        fLogBase = fLogStep * Fix(fMin * 0.99F / fLogStep)

        ' find out how often we need to draw the values
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLogStep * 10 * 10, fTextWidth, fOriginY)
        ' Measures the device gaps between 100× the step and 90×, 80× and 50× the step, one decade
        ' up. If even the widest gap (50 to 100) fits within a font height less 2, only every 10th
        ' multiple is labelled. Otherwise the next gap tested sets every 5th, then every 2nd. When
        ' none fits, every multiple is labelled.
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLogStep * 10 * 9, fTextWidth, fPixelSize)
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLogStep * 10 * 8, fTextWidth, fPixelSize80)
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLogStep * 10 * 5, fTextWidth, fPixelSize50)
        If Abs(fPixelSize50 - fOriginY) <= fFontHeight - 2 Then
            lModStep = 10
        ElseIf Abs(fPixelSize80 - fOriginY) <= fFontHeight - 2 Then
            lModStep = 5
        ElseIf Abs(fPixelSize - fOriginY) <= fFontHeight - 2 Then
            lModStep = 2
        Else
            lModStep = 1
        End If

        Do
            If fLogBase >= fMin Then

                ' And binds tighter than Or here. A label is drawn at the step value itself, at
                ' any multiple whose leading factor divides by lModStep, and at 2× the step when
                ' lModStep is 5. Example with step 10 and lModStep 5: 10, 20 and 50 get text,
                ' while 30 and 40 are drawn without it.
                bPaintText = fLogBase = fLogStep _
                        Or Fix(fLogBase / fLogStep) Mod lModStep = 0 _
                        Or lModStep = 5 And fLogBase = 2 * fLogStep
                ' draw primary labels
                fTextWidth = DrawPriceScaleItem(bDraw, bCurrentPrice, fMin, fMax, bPaintText, fLogBase, fFontHeight, nFormat, DeterminePriceFormat(fLogBase, CDbl(fLogStep)))

                ' Keeps the widest label so the caller can size the price scale.
                If fTextWidth > fMaxTextWidth Then fMaxTextWidth = fTextWidth

            End If

            ' draw minor scale labels
            If matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fWidth > 0 And lModStep = 1 Then

                ' Minor ticks are drawn only when every multiple is labelled and the scale has a
                ' width. They go to the price scale buffer.
                moPicture.EnableBuffer(mlPriceScaleBuffer, True, mlPriceScale)

                ' find out if minor steps are required at all
                ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLogBase + fLogStep, fTextWidth, fOriginY)
                ' The device distance between base+step and base+2·step sets the tick density.
                ' Under 25 gives ticks at tenths 0 and 5, under 40 gives every second tenth, and
                ' otherwise all ten are drawn.
                ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLogBase + 2 * fLogStep, fTextWidth, fPixelSize)
                If Abs(fPixelSize - fOriginY) < 25 Then
                    lStep = 5
                ElseIf Abs(fPixelSize - fOriginY) < 40 Then
                    lStep = 2
                Else
                    lStep = 1
                End If

                ' draw minor scale labels
                For lIndex = 0 To 9 Step lStep

                    ' Ticks are 2 pixels long. The middle tick (index 5) is doubled to 4, but only
                    ' when all ten are drawn.
                    lLength = 2
                    If lStep = 1 AndAlso lIndex = 5 Then
                        lLength = 4
                    End If

                    ' Example: base 30, step 10, index 5 gives a tick at 35. Ticks above fMax are
                    ' skipped.
                    fValue = fLogBase + lIndex * fLogStep / 10
                    If fValue <= fMax Then
                        ' X here is a fraction of the price scale width. The tick length is
                        ' converted as pixels × one pixel width / device width, and the tick runs
                        ' in from x=1 when the scale is at the left, or from x=0 otherwise.
                        If mbScaleAtLeft Then
                            moPicture.Line(0, 1, fValue, 1 - lLength * mfOnePixelSizeX / matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fWidth, fValue, mlColorText)
                        Else
                            moPicture.Line(0, 0, fValue, lLength * mfOnePixelSizeX / matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fWidth, fValue, mlColorText)
                        End If
                    End If
                Next lIndex

            End If

            ' Recomputing the step after advancing makes 90 → 100 switch the step from 10 to 100,
            ' so the next base is 200. The loop stops at fMax or when the step is not positive.
            fLogBase = fLogBase + fLogStep
            fLogStep = 10 ^ Fix(Log(Abs(fLogBase)) / Log(10))

        Loop While fLogBase < fMax And fLogStep > 0

        DrawPriceScaleLog = fMaxTextWidth
    End Function

    ''' <summary>
    ''' Builds the current-price text and always returns its padded width. The highlighted band and
    ''' text are drawn only when bDraw is set and the close lies within fMin..fMax.
    ''' </summary>
    Private Function DrawPriceScaleCurrent(ByVal bDraw As Boolean, _
                                        ByVal fFontHeight As Single, _
                                        ByVal nFormat As enuTextFormat, _
                                        ByVal fMin As Single, _
                                        ByVal fMax As Single, _
                                        ByVal fClosePrice As Single, _
                                        ByVal bCurrentBarVisible As Boolean) As Single
        Dim fTextWidth As Single
        Dim fOffsetY1 As Single
        Dim fOffsetY2 As Single
        Dim fOffsetX As Single
        Dim lColor As Integer
        Dim lBGColor As Integer
        Dim sClose As String

        ' The tag is drawn into the second price scale buffer, not the one used for labels and
        ' ticks.
        moPicture.EnableBuffer(mlPriceScaleBuffer2, True, mlPriceScale)

        ' Thousands separators are used once the integer part of fMax has more than 5 characters.
        ' Example: fMax 123456.7 gives "123456", so the grouped format applies.
        If Len(CStr(Fix(fMax))) > 5 Then
            sClose = Format(fClosePrice, "#,###,###,###,##0.00000")
        Else
            sClose = Format(fClosePrice, "0.00000")
        End If

        ' remove trailing zeros
        Do While Right(sClose, 1) = "0" And Len(sClose) - InStr(sClose, ".") > 1
            ' Trailing zeros are stripped while more than one digit follows the point. So
            ' "12.50000" becomes "12.5" and "12.00000" stops at "12.0".
            sClose = sClose.Substring(0, Len(sClose) - 1)
        Loop
        ' beautify the string:
        sClose = " " & sClose & " "

        ' format price
        fTextWidth = moPicture.TextWidth(sClose)

        If bDraw AndAlso (fClosePrice <= fMax And fClosePrice >= fMin) Then
            ' The band starts one pixel in from the scale's left edge. It spans half a font height
            ' above and below the close, which centres the text on the price.
            fOffsetX = PixelOffsetX(enuChartArea.enuChartAreaPriceScale, mfOnePixelSizeX, 0)
            fOffsetY1 = PixelOffsetY(enuChartArea.enuChartAreaPriceScale, -CInt(fFontHeight / 2), fClosePrice)
            fOffsetY2 = PixelOffsetY(enuChartArea.enuChartAreaPriceScale, CInt(fFontHeight / 2), fClosePrice)

            ' &HFFFFFFFF is -1 as an Integer, so the mask leaves the value unchanged. The test is
            ' really whether the background equals -1, and it picks the other of the two neutral
            ' fills.
            If (mlColorBackground And &HFFFFFFFF) = -1 Then
                lBGColor = -3092272
            Else
                lBGColor = -1
            End If

            ' overlay currentprice color
            If mlColorBackground = mlEXITCOLOR Then
                ' If the background already equals mlEXITCOLOR, a fixed colour is used instead so
                ' the warning band stays distinct.
                lColor = -3092272
            Else
                lColor = mlEXITCOLOR
            End If
            ' The neutral fill and the normal text colour are used when the current bar is visible
            ' or warning marks are off. Otherwise the warning colours are applied to both the band
            ' and the text below.
            moPicture.Line(38, fOffsetX, fClosePrice + fOffsetY1, 1 - fOffsetX, fClosePrice + fOffsetY2, TIIf(bCurrentBarVisible Or Not mbDisplayWarningMarks, lBGColor, lColor))
            ' draw the rectangle with the closing price
            moPicture.Text(sClose, 0, fClosePrice + fOffsetY1, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fWidth, Abs(matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fHeight), TIIf(bCurrentBarVisible Or Not mbDisplayWarningMarks, mlColorText, -1), moFont, nFormat)
        End If

        ' Returns the width even when nothing was drawn, so layout does not depend on whether the
        ' price is in range.
        DrawPriceScaleCurrent = fTextWidth
    End Function

    ''' <summary>
    ''' Paints alternating two-colour stripes, each fBeeSize device units tall, in an 8-pixel-wide
    ''' strip of the price scale running from fMax down to fMin.
    ''' </summary>
    Private Sub DrawPriceScaleBumbleBee(ByVal fMin As Single, ByVal fMax As Single, ByVal fClosePrice As Single)
        Dim bWhite As Boolean
        Dim fBeeSize As Single = 10
        Dim fCurrentBegin As Single
        Dim fCurrentEnd As Single
        Dim fPixelCoord As Single
        Dim fPixelXLeft As Single
        Dim fPixelXRight As Single
        Dim fScaleLeft As Single
        Dim fScaleRight As Single
        Dim fIndex As Single

        moPicture.EnableBuffer(mlPriceScaleBuffer, True, mlPriceScale)

        ' fPixelCoord starts as one pixel's width in scale-relative x. It is reused below as the
        ' running user-space y of each stripe's top.
        fPixelCoord = PixelOffsetX(enuChartArea.enuChartAreaPriceScale, mfOnePixelSizeX, 0)

        ' With the scale at left the strip covers x from 0 to 8 pixels. Otherwise it runs from 8
        ' pixels before the right edge to 1 pixel before it.
        fPixelXLeft = TIIf(mbScaleAtLeft, 0, 1 - fPixelCoord * 8)
        fPixelXRight = TIIf(mbScaleAtLeft, fPixelCoord * 8, 1 - fPixelCoord)

        ' fMax and fMin are converted to device y. The top is then converted back to user y so
        ' each stripe can be drawn in user units.
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fMax, fScaleRight, fCurrentBegin)
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fMin, fScaleRight, fCurrentEnd)
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, False, 0, fCurrentBegin, fScaleRight, fPixelCoord)
        ' Example: device span 0..35 gives stripes ending at 10, 20 and 30. The loop then leaves
        ' fIndex at 30, and the last stripe below covers 30 down to fMin. If the span is shorter
        ' than one stripe, or runs the other way, the loop is skipped and one stripe covers it
        ' all.
        For fIndex = fCurrentBegin To fCurrentEnd - fBeeSize Step fBeeSize
            ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, False, 0, fIndex + fBeeSize, fScaleRight, fScaleLeft)
            moPicture.Line(38, fPixelXLeft, fPixelCoord, fPixelXRight, fScaleLeft, TIIf(bWhite, -16711681, mlEXITCOLOR))
            ' Each stripe's bottom becomes the next stripe's top, and the colour flips every
            ' stripe.
            fPixelCoord = fScaleLeft
            bWhite = Not bWhite
        Next fIndex
        ' The final stripe always ends exactly at fMin, absorbing any remainder shorter than
        ' fBeeSize.
        ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, False, 0, fIndex, fScaleRight, fPixelCoord)
        moPicture.Line(38, fPixelXLeft, fPixelCoord, fPixelXRight, fMin, TIIf(bWhite, -16711681, mlEXITCOLOR))
    End Sub

    ''' <summary>
    ''' Returns the height of the date row: two text lines plus 2. It returns 0 when there is no
    ''' picture, the date scale is hidden, or the plot is under 100 device units tall. Drawing also
    ''' needs bDraw, a start bar before the end bar, and room for at least one label.
    ''' </summary>
    Private Function DrawDateScale(ByVal lStartTBO As Integer, _
                                ByVal lEndTBO As Integer, _
                                ByVal bDraw As Boolean, _
                                ByVal bTopLine As Boolean, _
                                ByVal fWidth As Single) As Single

        Dim tPeriodicity As enuPeriodicity
        Dim nCompression As Short

        Dim dLabel As Date
        Dim fRight As Single
        Dim fTextPos As Single
        Dim fMulti As Single
        Dim fGridX As Single
        Dim fOriginY As Single
        Dim bLast As Boolean
        Dim lLabelWidth As Integer
        Dim nMaxLabels As Integer
        ' calculated item length
        Dim fPosAndLen As Single
        Dim fItemLen As Single
        Dim lOffset As Integer
        Dim fLastRight As Single

        Dim sText As String
        Dim oTradePeriod As INSTradePeriodPC

        If moPicture Is Nothing Then
            Exit Function

        ElseIf Not mbShowDateScale Then
            Exit Function

        End If

        ' The price area's device height runs upwards (it is negative).
        If Math.Abs(matScales(enuChartArea.enuChartAreaPlot).tDevScale.fHeight) < 100 Then
            Exit Function
        End If

        ' The height is set before the bDraw check so a measuring pass still gets the row size.
        DrawDateScale = Fix(moPicture.TextHeight("Mar" & vbCrLf & "29")) + 2

        If Not bDraw Then
            Exit Function
        End If

        If lStartTBO >= lEndTBO Then
            Exit Function
        End If

        lLabelWidth = moPicture.TextWidth("12:59")
        If lLabelWidth = 0 Then
            Exit Function
        End If

        ' Allows one label per twice the width of "12:59". Example: 600 wide with a 30-wide label
        ' gives 10 labels.
        nMaxLabels = CInt(fWidth / (lLabelWidth * 2))
        If nMaxLabels < 1 Then
            Exit Function
        End If

        Dim dStart As Date
        Dim dPosAndEnd As Date
        Dim dLastBarDate As Date

        dStart = moDP.TradePeriodPC.ConvertTBOToDate(lStartTBO)
        dPosAndEnd = moDP.TradePeriodPC.ConvertTBOToDate(lEndTBO)

        ' Picks the label timeframe from the label budget and the visible bar span.
        GetPCForDateScale(nMaxLabels, bTopLine, lStartTBO, lEndTBO, moDP, tPeriodicity, nCompression)

        ' Relies on enum order: monthly and coarser periodicities request the trade period with
        ' the data's time zone as well.
        If tPeriodicity >= enuPeriodicity.enuPeriodMonthly Then
            oTradePeriod = goTradePeriodMgr.GetReference(moDP.Symbol, moDP.Country, moDP.TradePeriodPC.Exchange, tPeriodicity, nCompression, moDP.TradePeriodPC.TimeZone, Nothing)
        Else
            oTradePeriod = goTradePeriodMgr.GetReference(moDP.Symbol, moDP.Country, moDP.TradePeriodPC.Exchange, tPeriodicity, nCompression)
        End If

        ' The first label is the label period's trade date of the last visible bar. The loop then
        ' steps one label period back per pass until it passes dStart or reaches an invalid date.
        dLabel = oTradePeriod.MakeTradeDate(dPosAndEnd)

        fRight = ZenveLor_IOTPicture_XUserToDev(lEndTBO, enuChartArea.enuChartAreaDates)
        dLastBarDate = dPosAndEnd

        Do While dLabel >= dStart And Not bLast
            ' On non-time-based data the label snaps to the date of the record found for it, so it
            ' lines up with an actual bar.
            If Not moDP.Period.TimeBased Then
                lOffset = moDP.FindRecordByDate(dLabel)
                ' should never fail
                If lOffset >= 0 Then
                    dLabel = moDP.Date(lOffset)
                End If
            End If
            sText = FormatDateLabel(dLabel, tPeriodicity, bTopLine)
            fPosAndLen = moPicture.TextWidth(sText)
            fItemLen = moPicture.TextHeight(sText)

            ' For intraday, daily and weekly labels fMulti is half the text width, which centres
            ' the text on its tick. The periodicity does not change inside the call, so for other
            ' periodicities fMulti stays 0 and the text starts at the tick.
            If CPeriod.IsIntradayPeriodicity(tPeriodicity) OrElse tPeriodicity = enuPeriodicity.enuPeriodDaily Or tPeriodicity = enuPeriodicity.enuPeriodWeekly Then
                fMulti = fPosAndLen / 2
            End If

            ' grab DP index of this label
            lOffset = moDP.TradePeriodPC.ConvertDateToTBO(dLabel)

            fRight = ZenveLor_IOTPicture_XUserToDev(lOffset, enuChartArea.enuChartAreaDates)

            ' The top line sits at 1.0 and the bottom at 0.5 in the date area. Nothing is drawn
            ' when Clip returns True for the text box.
            If Not Clip(enuChartArea.enuChartAreaDates, lOffset, 0.5 + TIIf(bTopLine, 0.5, 0), fPosAndLen, fItemLen, -fMulti, 0) Then

                ' Going right to left, a label is drawn only if its right edge lies left of the
                ' previously drawn label's left edge, which is what fLastRight actually stores.
                ' Example: the previous label is centred at 500 and 40 wide, so fLastRight is 480.
                ' A label at 470 has its right edge at 490 and is skipped. A value of 0 means
                ' nothing has been drawn yet.
                If (fRight + fMulti < fLastRight) OrElse fLastRight = 0 Then
                    RenderText(enuChartArea.enuChartAreaDates, sText, lOffset, 0.5 + TIIf(bTopLine, 0.5, 0), mlColorText, -fMulti, 0, enuTextFormat.enuTextFormatNoClip)
                    fLastRight = fRight - fMulti
                End If

            End If

            ' store the last dLabel in order to use it in the code directly after this loop
            dLastBarDate = dLabel

            ' The bottom row gets a 3-pixel tick at the date area origin for every label date,
            ' drawn or not.
            If Not bTopLine Then
                moPicture.Line(0, fRight, matScales(enuChartArea.enuChartAreaDates).tDevScale.fOriginY, fRight, matScales(enuChartArea.enuChartAreaDates).tDevScale.fOriginY - 3 * mfOnePixelSizeY, mlColorText)
            End If

            ' With the grid shown, each top-row label adds a vertical grid line the full height of
            ' the price area.
            If bTopLine And mbShowGrid Then
                ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, lOffset, 0, fGridX, fOriginY)
                moPicture.Line(0, fGridX, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, fGridX, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight - 1, mlColorGrid)
            End If

            ' The loop ends at the first label date the label trade period reports as invalid.
            ' Otherwise it steps one period back.
            bLast = Not oTradePeriod.IsValidDate(dLabel)
            ' next label
            If Not bLast Then
                dLabel = oTradePeriod.DateBarsAfter(dLabel, -1)
            End If
        Loop

        ' After the backward walk, the code looks forward from dStart for one label left of the
        ' leftmost processed position (fRight). It stops at the first candidate that Clip passes,
        ' whether or not that candidate fits.
        If oTradePeriod.IsValidDate(dStart) Then

            ' fill in left boundary
            dLabel = dStart

            Do While dLabel < dLastBarDate

                sText = FormatDateLabel(dLabel, tPeriodicity, bTopLine)
                fTextPos = moPicture.TextWidth(sText)
                fItemLen = moPicture.TextHeight(sText)

                ' Unlike the main loop, only minutes are listed here. For other intraday
                ' periodicities fMulti keeps the value it had from the backward walk.
                If tPeriodicity = enuPeriodicity.enuPeriodMinutes Or tPeriodicity = enuPeriodicity.enuPeriodDaily Or tPeriodicity = enuPeriodicity.enuPeriodWeekly Then
                    fMulti = fTextPos / 2
                End If

                lOffset = moDP.TradePeriodPC.ConvertDateToTBO(dLabel)
                If Not Clip(enuChartArea.enuChartAreaDates, lOffset, 0.5 + TIIf(bTopLine, 0.5, 0), fTextPos, fItemLen, -fMulti, 0) Then
                    fPosAndLen = ZenveLor_IOTPicture_XUserToDev(lOffset, enuChartArea.enuChartAreaDates)
                    ' We reached the first label - stop here
                    If fPosAndLen + fTextPos < fRight Then
                        RenderText(enuChartArea.enuChartAreaDates, sText, lOffset, 0.5 + TIIf(bTopLine, 0.5, 0), mlColorText, -fMulti, 0, enuTextFormat.enuTextFormatNoClip)
                    End If
                    Exit Do
                End If

                dLabel = oTradePeriod.DateBarsAfter(dLabel, 1)
            Loop

        End If

    End Function


    ''' <summary>
    ''' Returns the label periodicity and compression through ByRef. An explicit
    ''' moDateScaleTimeframe wins. Non-time-based, non-calculated data gets fixed daily (top) or
    ''' minute (bottom) labels. Otherwise the days covered per label are estimated and mapped
    ''' through thresholds, and the result is never finer than the chart's own timeframe.
    ''' </summary>
    Private Sub GetPCForDateScale(ByVal nMaxLabels As Integer, ByVal bTopLine As Boolean, ByVal lStartTBO As Integer, ByVal lEndTBO As Integer, ByVal oDP As COTDPBase, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short)
        Dim fPCMillisecond As Single
        Dim fBarMillisecond As Single
        Dim fMillisecond As Single
        Dim oTradePeriod As INSTradePeriodPC

        ' at runtime we can be asked for a specific timeframe to be displayed on the date axis
        ' check it here and return
        If Not moDateScaleTimeframe Is Nothing Then
            nPeriodicity = moDateScaleTimeframe.Periodicity
            nCompression = moDateScaleTimeframe.Compression

            Exit Sub
        End If

        ' find out what's periodicity to use
        If VelnoMex.CPeriod.IsNonTimeBased(mnPeriodicity) Then

            ' from the first DP bar we derive its TBO and by converting
            ' the rest of the DP bars this way we're finding their TBO
            If VelnoMex.CPeriod.IsCalculated(mnPeriodicity) Then
                ' Calculated periodicities measure the span in base bars, with tick data treated
                ' as 1-minute. The visible range is clamped to 0..NumRec-1 before record dates are
                ' read, then converted to positions in that trade period.
                If oDP.Period.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    nCompression = 1
                Else
                    nPeriodicity = oDP.Period.BasePeriodicity
                    nCompression = oDP.Period.BaseCompression
                End If
                oTradePeriod = moDP.TradePeriod(nPeriodicity, nCompression)

                If lStartTBO < 0 Then lStartTBO = 0
                If lStartTBO > oDP.NumRec - 1 Then lStartTBO = oDP.NumRec - 1
                If lEndTBO < 0 Then lEndTBO = 0
                If lEndTBO > oDP.NumRec - 1 Then lEndTBO = oDP.NumRec - 1

                lStartTBO = oTradePeriod.ConvertDateToTBO(oDP.Date(lStartTBO))
                lEndTBO = oTradePeriod.ConvertDateToTBO(oDP.Date(lEndTBO))

            Else
                ' This early exit skips the final check against the chart's own timeframe.
                nPeriodicity = IIf(bTopLine, enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodMinutes)
                nCompression = 1
                Exit Sub
            End If
        Else

            oTradePeriod = moDP.TradePeriodPC

        End If

        ' days covered per label, based on the last bar
        fBarMillisecond = (oTradePeriod.ConvertTBOToDate(lEndTBO) - oTradePeriod.ConvertTBOToDate(lEndTBO - 1)).TotalDays * (lEndTBO + 1 - lStartTBO) / nMaxLabels

        ' days covered per label, based on the bar before the last one
        fPCMillisecond = (oTradePeriod.ConvertTBOToDate(lEndTBO - 1) - oTradePeriod.ConvertTBOToDate(lEndTBO - 2)).TotalDays * (lEndTBO + 1 - lStartTBO) / nMaxLabels

        ' use the smaller of these values
        fMillisecond = TIIf(fBarMillisecond <= fPCMillisecond, fBarMillisecond, fPCMillisecond)

        ' Days per label = the length of one bar in days × visible bar count / nMaxLabels, taking
        ' the smaller of the last two bar intervals so a single long gap does not inflate it.
        ' Example: 5-minute bars, 200 bars, 10 labels gives 200/288/10 ≈ 0.069 days. That is
        ' weekly on the top row and daily on the bottom row, since it is not under 60/1440.
        If bTopLine Then
            ' top line can display days, weeks, months, years..
            Select Case True
                Case fMillisecond < 1 / 24
                    nPeriodicity = enuPeriodicity.enuPeriodDaily
                    nCompression = 1

                Case fMillisecond < 1
                    nPeriodicity = enuPeriodicity.enuPeriodWeekly
                    nCompression = 1

                Case fMillisecond < 5
                    nPeriodicity = enuPeriodicity.enuPeriodMonthly
                    nCompression = 1

                Case Else
                    nPeriodicity = enuPeriodicity.enuPeriodYearly
                    ' Example: 800 days per label gives 1 + Fix(800/350) = 3 years per label.
                    nCompression = CShort(1 + Fix(fMillisecond / 350))
            End Select

        Else
            ' bottom line can display minutes, hours, days...
            Select Case True
                ' there is space for at least one minute item
                Case fMillisecond < 1 / 1440
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    nCompression = 1

                    ' there is space for at least one five minute item
                Case fMillisecond < 5 / 1440
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    nCompression = 5

                    ' there is space for at least one fifteen minute item
                Case fMillisecond < 15 / 1440
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    nCompression = 15

                    ' there is space for at least one thirty minute item
                Case fMillisecond < 30 / 1440
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    nCompression = 30

                    ' label every 60 minutes - hours
                Case fMillisecond < 60 / 1440
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    nCompression = 60

                    ' there is space for at least one daily item
                Case fMillisecond < 1
                    nPeriodicity = enuPeriodicity.enuPeriodDaily
                    nCompression = 1

                    ' there is space for at least one weekly item
                Case fMillisecond < 5
                    nPeriodicity = enuPeriodicity.enuPeriodWeekly
                    nCompression = 1

                    ' there is space for at least one monthly item
                Case fMillisecond < 31
                    nPeriodicity = enuPeriodicity.enuPeriodMonthly
                    nCompression = 1

                    ' there is space for at least one quarterly item
                Case fMillisecond < 3 * 31
                    nPeriodicity = enuPeriodicity.enuPeriodQuarterly
                    nCompression = 1

                Case fMillisecond < 400
                    nPeriodicity = enuPeriodicity.enuPeriodQuarterly
                    nCompression = 2

                Case Else
                    nPeriodicity = enuPeriodicity.enuPeriodYearly
                    nCompression = CShort(1 + Fix(fMillisecond / 350))
            End Select

        End If

        ' Depends on enum order running from fine to coarse. Example: on a 15-minute chart a
        ' computed 5-minute choice is raised to 15 minutes, because the axis is never labelled
        ' finer than the bars.
        If nPeriodicity < mnPeriodicity Or (nPeriodicity <= mnPeriodicity And nCompression < mnCompression) Then
            nPeriodicity = mnPeriodicity
            nCompression = mnCompression
        End If

    End Sub

    Private Function FormatDateLabel(ByVal dLabel As Date, ByVal nPeriodicity As enuPeriodicity, ByVal bTopLine As Boolean) As String
        Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodMinutes
                ' Minute labels show 24-hour time, so compressions of 60 show whole hours.
                FormatDateLabel = Format(dLabel, "HH:mm")

            Case enuPeriodicity.enuPeriodDaily
                ' The top row shows month and day. The bottom row shows only the day number, and
                ' the % marks a lone "d" as a custom format rather than a standard one.
                FormatDateLabel = Format(dLabel, TIIf(bTopLine, "MMM dd", "%d"))

            Case enuPeriodicity.enuPeriodWeekly
                FormatDateLabel = Format(dLabel, TIIf(bTopLine, "MMM dd", "%d"))

            Case enuPeriodicity.enuPeriodMonthly
                FormatDateLabel = Format(dLabel, "MMM")

            Case enuPeriodicity.enuPeriodQuarterly
                ' (Month+1)/3 never ends in .5, so CInt maps months 1–3 to Q1, 4–6 to Q2, 7–9 to
                ' Q3 and 10–12 to Q4. Example: month 7 gives 8/3 = 2.67, which rounds to 3.
                FormatDateLabel = "Q" & CInt((dLabel.Month + 1) / 3).ToString()

            Case Else
                ' for years and others
                FormatDateLabel = Format(dLabel, "yyyy")
        End Select
    End Function


    ''' <summary>
    ''' Draws the maximum-volume label at the top of the volume scale (fMaxVolume × mfVOLUMESLACK)
    ''' and returns its text width. It returns 0 when there is no picture, volume is hidden, or the
    ''' plot is smaller than the minimum size.
    ''' </summary>
    Private Function DrawVolumeScale(ByVal bDraw As Boolean, _
                                ByVal fMaxVolume As Single) As Single
        Dim sText As String
        Dim nFormat As enuTextFormat

        If moPicture Is Nothing Then
            Exit Function

        ElseIf Not mbVolumeVisible Then
            Exit Function

        ElseIf Not mbShowVolumeData Then
            Exit Function

        ElseIf matScales(enuChartArea.enuChartAreaPlot).tDevScale.fWidth < mfSMALLESTWIDTH Or Math.Abs(matScales(enuChartArea.enuChartAreaPlot).tDevScale.fHeight) < mfSMALLESTHEIGHT Then
            Exit Function
        End If

        If goGlobals.Mode = enuMode.enuModeTechnicalAnalysis Then
            ' In technical analysis mode the value is shown as a whole-number percentage. Other
            ' modes use the shared volume formatter with a leading space.
            sText = Format(fMaxVolume, "0") & "%"
        Else
            sText = " " & CUtility.FormatVolume(fMaxVolume)
        End If
        If goGlobals.Mode <> enuMode.enuModeMutualFundManager Then sText = sText & " "

        If bDraw Then
            ' The text is right-aligned when the scale is at the left and left-aligned otherwise,
            ' so it hugs the scale edge.
            nFormat = enuTextFormat.enuTextFormatNoClip Or TIIf(mbScaleAtLeft, enuAlignRight, enuAlignLeft)
            RenderText(enuChartArea.enuChartAreaVolumeScale, sText, 0, fMaxVolume * mfVOLUMESLACK, mlColorText, 0, 0, nFormat)
        End If

        DrawVolumeScale = moPicture.TextWidth(sText)

    End Function


    ''' <summary>
    ''' Draws the history marker as a vertical line at the bar for mdHistoryBarDate. It is drawn
    ''' only when enabled and that bar lies within lStartTBO..lEndTBO. X is given in bar positions,
    ''' which the bar buffer's scale maps to device space.
    ''' </summary>
    Private Sub DrawHistoryBar(ByVal lStartTBO As Integer, _
                                ByVal lEndTBO As Integer, _
                                ByVal fMaxVolume As Single)
        Dim fX As Single
        Dim fOffset As Single
        Dim fYTop As Single
        Dim fYBottom As Single
        Dim lTBO As Integer

        ' The top and bottom of the price area are taken in user units, so the line spans its full
        ' height.
        fYTop = matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY
        fYBottom = matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight

        If mbHistoryBarVisible Then

            lTBO = moDP.TradePeriodPC.ConvertDateToTBO(mdHistoryBarDate)
            If lTBO >= lStartTBO And lTBO <= lEndTBO Then

                ' draw history line on dateline
                moPicture.EnableBuffer(mlBarBuffer2, True, mlBarScale)
                moPicture.Line(0, lTBO, fYTop, lTBO, fYBottom, mlColorHistoryMarker)

                If mnNumFullPlots > 0 Then
                    ' With full plots present, a second line runs from the price top down to the
                    ' price device origin less the volume area height, converted to user y.
                    fOffset = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY - matScales(enuChartArea.enuChartAreaVolume).tDevScale.fHeight
                    ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, 1, fOffset, fX, fOffset)
                    moPicture.Line(0, lTBO, fYTop, lTBO, fOffset, mlColorHistoryMarker)
                End If

                ' draw history bar on volume scale
                moPicture.EnableBuffer(mlVolumeBuffer2, True, mlVolumeScale)
                ' On the volume scale the marker reaches mfVOLUMESLACK × fMaxVolume, the same
                ' height used for the volume label.
                moPicture.Line(0, lTBO, 0, lTBO, fMaxVolume * mfVOLUMESLACK, mlColorHistoryMarker)
            End If
        End If

    End Sub

#Region "Locks"
    ''' <summary>
    ''' Rebuilds the lock buttons in their own buffer on every call. It is skipped entirely in
    ''' mutual fund manager mode. A button is drawn only when its area starts to the right of the
    ''' Plot5 area's right edge.
    ''' </summary>
    Private Sub DrawLocks()

        Dim nChartArea As enuChartArea
        ' label
        Dim sText As String
        ' positions on the screen
        Dim X1 As Single
        Dim Y1 As Single
        ' cumulative width and height of the button
        Dim fWidth As Single
        Dim fHeight As Single
        ' offset of a rectangle
        Dim fOffset As Single

        Dim bShortButtons As Boolean
        Dim oPeriod As VelnoMex.CPeriod

        If goGlobals.Mode = enuMode.enuModeMutualFundManager Then Exit Sub

        moPicture.ClearBuffer(mlLocksBuffer)
        moPicture.EnableBuffer(mlLocksBuffer, True, 0)

        ' Without API drawing, the band is inset by one pixel from the plot's left edge.
        If moPicture.API Then
            fOffset = 0
        Else
            fOffset = mfOnePixelSizeX
        End If

        Dim fScalesRight As Single

        ' Every button is compared against this right edge, and any button starting at or left of
        ' it is not drawn.
        fScalesRight = matScales(enuChartArea.enuChartAreaPlot5).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPlot5).tDevScale.fWidth
        bShortButtons = mbShortButtons

        nChartArea = enuChartArea.enuChartAreaBidAsk
        X1 = matScales(enuChartArea.enuChartAreaPlot).tDevScale.fOriginX + fOffset
        Y1 = matScales(nChartArea).tDevScale.fOriginY
        fWidth = matScales(enuChartArea.enuChartAreaPlot).tDevScale.fWidth - fOffset
        fHeight = matScales(nChartArea).tDevScale.fHeight + mfOnePixelSizeY

        ' The bid/ask strip gets its own fill only when its colour differs from the chart
        ' background.
        If mlColorRTStatsBackground <> mlColorBackground Then
            moPicture.Line(38, X1, Y1, X1 + fWidth, Y1 + fHeight, mlColorRTStatsBackground)
        End If

        If moPicture.API Then
            ' In API mode, a lock-autoscale area with no width ends the routine before any button
            ' is drawn.
            If matScales(enuChartArea.enuChartAreaLockAutoScale).tDevScale.fWidth <= 0 Then Exit Sub
        End If

        ' Time lock horizontal band (locks timeframe and time period)
        If mbLockTimeframeVisible Then
            nChartArea = enuChartArea.enuChartAreaLockTimeFrame
            If Not (moDP Is Nothing) Then
                ' The period comes from the data when it is loaded, otherwise from the stored
                ' periodicity and compression.
                oPeriod = New VelnoMex.CPeriod(moDP.Period)
            Else
                oPeriod = VelnoMex.CProfile.GetPeriod(mnPeriodicity, mnCompression)
            End If

            X1 = matScales(nChartArea).tUserScale.fOriginX
            Y1 = matScales(nChartArea).tUserScale.fOriginY + matScales(nChartArea).tUserScale.fHeight

            If Not oPeriod Is Nothing Then
                ' When locked, the button shows the period's short description. When not locked,
                ' it shows a generic label in short or long form.
                sText = TIIf(mbLockTimeFrame, "  " & oPeriod.ShortDescriptionTL, TIIf(bShortButtons, " P ", " Period "))
            End If

            If matScales(nChartArea).tDevScale.fOriginX > fScalesRight Then
                RenderText(nChartArea, sText, X1, Y1, mlColorRTStatsText, 0, 1, enuTextFormat.enuTextFormatNoClip)
                DrawButton(mbLockTimeFrame, matScales(nChartArea).tDevScale.fOriginX, matScales(nChartArea).tDevScale.fOriginY - 2, matScales(nChartArea).tDevScale.fWidth, matScales(nChartArea).tDevScale.fHeight + 4, mlColorRTStatsBackground, True)
            End If
        End If

        ' Lock symbol
        If mbLockSymbolVisible Then

            nChartArea = enuChartArea.enuChartAreaLockSymbol
            X1 = matScales(nChartArea).tUserScale.fOriginX
            Y1 = matScales(nChartArea).tUserScale.fOriginY + matScales(nChartArea).tUserScale.fHeight

            sText = "  " & LockSymbolText(bShortButtons)

            If matScales(nChartArea).tDevScale.fOriginX > fScalesRight Then
                RenderText(nChartArea, sText, X1, Y1, mlColorRTStatsText, 0, 1, enuTextFormat.enuTextFormatNoClip)
                DrawButton(mbLockSymbol, matScales(nChartArea).tDevScale.fOriginX, matScales(nChartArea).tDevScale.fOriginY - 2, matScales(nChartArea).tDevScale.fWidth, matScales(nChartArea).tDevScale.fHeight + 4, mlColorRTStatsBackground, True)
            End If
        End If

        ' Lock scale
        nChartArea = enuChartArea.enuChartAreaLockAutoScale
        If mbLockAutoScaleVisible And (matScales(nChartArea).tDevScale.fOriginX > fScalesRight) Then
            X1 = matScales(nChartArea).tUserScale.fOriginX
            Y1 = matScales(nChartArea).tUserScale.fOriginY + matScales(nChartArea).tUserScale.fHeight
            RenderText(nChartArea, TIIf(bShortButtons, TL(" S "), TL(" Scale ")), X1, Y1, mlColorRTStatsText, 1, 1, enuTextFormat.enuTextFormatNoClip)
            X1 = matScales(nChartArea).tDevScale.fOriginX + matScales(nChartArea).tDevScale.fWidth - 16
            Y1 = matScales(nChartArea).tDevScale.fOriginY + matScales(nChartArea).tDevScale.fHeight
            ' This button passes the negation of its lock flag, while the symbol and timeframe
            ' buttons pass their flags directly.
            DrawButton(Not mbLockAutoScale, matScales(nChartArea).tDevScale.fOriginX, matScales(nChartArea).tDevScale.fOriginY - 2, matScales(nChartArea).tDevScale.fWidth, matScales(nChartArea).tDevScale.fHeight + 4, mlColorRTStatsBackground, True)
        End If

        ' Lock group
        nChartArea = enuChartArea.enuChartAreaLockGroup
        If mbLockGroupVisible And (matScales(nChartArea).tDevScale.fOriginX > fScalesRight) Then
            X1 = matScales(nChartArea).tUserScale.fOriginX
            Y1 = matScales(nChartArea).tUserScale.fOriginY + matScales(nChartArea).tUserScale.fHeight
            RenderText(nChartArea, TIIf(bShortButtons, TL(" G "), TL(" Group ")), X1, Y1, mlColorRTStatsText, 10, 1, enuTextFormat.enuTextFormatNoClip)
            X1 = matScales(nChartArea).tDevScale.fOriginX + matScales(nChartArea).tDevScale.fWidth - 16
            Y1 = matScales(nChartArea).tDevScale.fOriginY + matScales(nChartArea).tDevScale.fHeight
            ' The group button is pressed when the lock type is symbol group. It is inset by 5 and
            ' narrowed by 6, and it is the only one called with False as the last argument.
            DrawButton(mnLockType = enuLockType.enuLockSymbolGroup, matScales(nChartArea).tDevScale.fOriginX + 5, matScales(nChartArea).tDevScale.fOriginY - 2, matScales(nChartArea).tDevScale.fWidth - 6, matScales(nChartArea).tDevScale.fHeight + 4, mlColorRTStatsBackground, False)
        End If
    End Sub

#End Region

End Class
