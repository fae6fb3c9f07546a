Option Strict Off
Option Explicit On

Imports ZenveLor

Public Module modCommon
#Region " Constant Values: "

    ''' <summary>
    ''' Sentinel upper level for UpdateUpperLowerLevels when no confirmed cluster lies above the
    ''' close. For closes below this value, the confluence routines' test Close &gt; fUpperValue
    ''' stays false, so the band is not recomputed on every record.
    ''' </summary>
    Private Const LargestSingle As Single = 10000000.0!
#End Region
    ''' <summary>
    ''' First month of each calendar quarter, indexed by the quarter number 0 to 3 that
    ''' BoundaryCrossed derives. Entry 0 (January) is also the wrap target after the last quarter.
    ''' </summary>
    Private anQuarterStartMonth() As Integer = {1, 4, 7, 10}

    ''' <summary>
    ''' Decides whether a new period starts between records nRec - 1 and nRec, so nRec must be at
    ''' least 1. Only the quarterly case reads nStartRec. The default, weekly and monthly cases
    ''' compare the two adjacent dates alone.
    ''' </summary>
    Public Function BoundaryCrossed(ByVal adDate() As Date, ByVal nRec As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nBoundary As enuMoneyZoneBoundaries, ByVal nStartRec As Integer) As Boolean
        ' The default boundary depends on periodicity. At or below enuPeriodMinutes, a drop in the
        ' hour marks a new day, e.g. 15:00 followed by 09:30. Above it, a drop in the day of month
        ' marks a new month, e.g. the 29th followed by the 2nd.
        If nBoundary = enuMoneyZoneBoundaries.enuDefault Then
            If nPeriodicity <= enuPeriodicity.enuPeriodMinutes Then
                Return (adDate(nRec).Hour < adDate(nRec - 1).Hour)
            Else
                Return (adDate(nRec).Day < adDate(nRec - 1).Day)
            End If
        End If

        Select Case nBoundary
            Case enuMoneyZoneBoundaries.enuWeekly
                ' Gives True when the two bars fall on different dates and either the current bar
                ' is a Monday or the previous bar is a Friday. Two midweek days such as Tuesday
                ' then Wednesday give False, as do two bars on the same Monday.
                Return Not ((adDate(nRec).Date = adDate(nRec - 1).Date) OrElse (adDate(nRec).DayOfWeek <> DayOfWeek.Monday AndAlso adDate(nRec - 1).DayOfWeek <> DayOfWeek.Friday))               'Allow for Breaks in Data and Month Changes if not seen on Bar before
            Case enuMoneyZoneBoundaries.enuMonthly
                ' Same test as the default for periodicities above enuPeriodMinutes: the 30th
                ' followed by the 1st gives True, while consecutive bars inside one month give
                ' False.
                Return (adDate(nRec).Day < adDate(nRec - 1).Day)                                                'Allow for Breaks in Data and Week Changes if not seen on Bar before
            Case enuMoneyZoneBoundaries.enuQuartly
                Dim bFirstQuarter As Boolean
                Dim nQuarter As Integer

                ' A negative nStartRec selects backward mode, and its absolute value is the record
                ' that fixes the quarter. Callers scanning backwards from the last bar pass a
                ' negated record. Callers scanning forwards pass the record as is.
                If nStartRec < 0 Then bFirstQuarter = True
                ' Flooring month / 3.1 yields the quarter index 0 to 3: March gives 0.97, floored
                ' to 0; April gives 1.29, giving 1; December gives 3.87, giving 3. The Double from
                ' Math.Floor narrows to Integer implicitly under Option Strict Off.
                nQuarter = Math.Floor(adDate(Math.Abs(nStartRec)).Month / 3.1)

                ' Backward mode fires when the previous bar lies in the month just before the
                ' reference quarter's first month. E.g. a reference in May (quarter 1) fires for a
                ' bar whose predecessor is in March, and quarter 0 looks for December. The test
                ' reads the month alone, so it holds for every bar whose predecessor is in that
                ' month.
                If bFirstQuarter Then
                    If nQuarter = 0 Then
                        If adDate(nRec - 1).Month = 12 Then Return (True)
                    Else
                        If adDate(nRec - 1).Month = anQuarterStartMonth(nQuarter) - 1 Then Return (True)
                    End If
                Else
                    ' Forward mode fires when the current bar is in the first month of the quarter
                    ' after the reference quarter, wrapping from quarter 3 to January. E.g. a
                    ' reference in August (quarter 2) fires for bars in October; being a month
                    ' test, it holds for each bar in that month.
                    If nQuarter = anQuarterStartMonth.Length - 1 Then
                        If adDate(nRec).Month = anQuarterStartMonth(0) Then Return (True)
                    Else
                        If adDate(nRec).Month = anQuarterStartMonth(nQuarter + 1) Then Return (True)
                    End If
                End If

            Case Else
        End Select
        ' Reached when the quarterly test fails and for any boundary value that has no case.
        Return (False)
    End Function

    ''' <summary>
    ''' Draws histograms of per-level volume from indMoneyZoneVolumeData as horizontal price lines,
    ''' walking backward from the last record. In historical mode each histogram sits at a boundary
    ''' record and extends right into the period after it, and at most nNumHistograms are drawn. In
    ''' developing mode only the open period is drawn, once, at the last record. A zero
    ''' nNumHistograms draws nothing.
    ''' </summary>
    Public Sub PlotVolumeProfile(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotExBase, ByVal oIndicators As CIndicatorLibBase, ByVal fTPOIncrement As Single, ByVal nUnit As enuMoneyZoneUnit,
                                 ByVal nLookback As Integer, ByVal nNumHistograms As Integer, ByVal nLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nWidth As Short,
                                 ByVal bDeveloping As Boolean, ByVal nBoundary As enuMoneyZoneBoundaries)
        Dim nHistogramCount As Integer
        Dim i As Integer
        Dim adDate() As Date
        Dim afMoneyZoneLevels() As Single
        Dim afVolume() As Single
        Dim nEndRec As Integer

        Dim nStartRec As Integer
        Dim fVolumePercent As Single
        Dim fmaxvolume As Single
        Dim nMaxStartRec As Integer
        Dim nMaxEndRec As Integer
        Dim nLineEndRec As Integer
        Dim nNumRecsFeeble As Integer
        Dim nLoop As Integer
        Dim nLookbackFeeble As enuMoneyZoneHistorical
        Dim nLength As Integer

        Dim nEndRecs As Integer = oDP.NumRec - 1

        If nNumHistograms = 0 Then Exit Sub
        ' These arrays go to the indicator library to be filled; the drawing loop below draws one
        ' line per element of afMoneyZoneLevels.
        ReDim afMoneyZoneLevels(nEndRecs)
        ReDim afVolume(nEndRecs)
        adDate = oDP.ArrDate()

        If bDeveloping Then
            ' Developing mode asks the range lookup for the current period alone when nLookback is
            ' zero, and for all data otherwise. Historical mode is used for completed periods.
            nLookbackFeeble = IIf(nLookback = 0, enuMoneyZoneHistorical.enuCurrent, enuMoneyZoneHistorical.enuAll)
            ' Scans backward from the second-to-last record for the most recent boundary, in
            ' backward mode anchored at the last record. On exit nStartRec is the first record of
            ' the open period and nNumRecsFeeble its width up to the last record; e.g. last record
            ' 500 and a boundary at 480 give 480 and 20. With no boundary the loop ends at record
            ' 1.
            For nLoop = nEndRecs - 1 To 1 Step -1
                nStartRec = nLoop
                nNumRecsFeeble = nEndRecs - nStartRec
                If BoundaryCrossed(adDate, nLoop, oDP.Periodicity, nBoundary, -nEndRecs) Then Exit For
            Next
        Else
            nLookbackFeeble = enuMoneyZoneHistorical.enuHistorical
        End If

        ' Main pass, newest to oldest. In developing mode the last record always enters the block
        ' so the open period is drawn there; other records enter only at boundaries. The quarterly
        ' reference is the record before the latest nStartRec, or the last record while nStartRec
        ' is still 0.
        For nEndRec = nEndRecs To 1 Step -1
            If BoundaryCrossed(adDate, nEndRec, oDP.Periodicity, nBoundary, IIf(nStartRec = 0, -nEndRecs, -(nStartRec - 1))) OrElse (bDeveloping AndAlso nEndRec = nEndRecs) Then
                ' The range is anchored one record past the boundary. The first output, held here
                ' in nMaxEndRec, is the lower record and must not exceed the second, nMaxStartRec;
                ' a negative output from either rejects the range.
                oIndicators.indDetermineMoneyZoneRecordRange2(oDP, nLookback, nLookbackFeeble, nEndRec + 1, nBoundary, nMaxEndRec, nMaxStartRec)
                If nMaxEndRec <= nMaxStartRec AndAlso nMaxEndRec >= 0 AndAlso nMaxStartRec >= 0 Then
                    If Not bDeveloping Then
                        ' Historical mode measures the period that follows this boundary by
                        ' scanning forward to the next boundary. nNumRecsFeeble ends as that
                        ' period's width; e.g. a boundary at 200 and the next at 220 give 20. With
                        ' no later boundary it runs to the last record. The histogram then starts
                        ' at the boundary record itself.
                        For nLoop = nEndRec + 1 To oDP.NumRec - 1
                            nNumRecsFeeble = nLoop - nEndRec
                            If BoundaryCrossed(adDate, nLoop, oDP.Periodicity, nBoundary, nEndRec + 1) Then Exit For
                        Next
                        nStartRec = nEndRec
                    End If
                    ' Periods of three records or fewer are skipped. In developing mode only the
                    ' pass at the last record draws; IIf evaluates both branches but only the
                    ' selected one matters.
                    If nNumRecsFeeble > 3 AndAlso IIf(bDeveloping, nEndRec = nEndRecs, True) Then
                        If oIndicators.indMoneyZoneScale(oDP, nMaxEndRec, nMaxStartRec, fTPOIncrement, nUnit, afMoneyZoneLevels) Then
                            If oIndicators.indMoneyZoneVolumeData(oDP, nMaxEndRec, nMaxStartRec, afMoneyZoneLevels, afVolume, fVolumePercent, nLength, fmaxvolume) Then
                                ' The maximum is the divisor for every line length, so a zero
                                ' maximum skips the histogram.
                                If fmaxvolume > 0 Then
                                    For i = 0 To afMoneyZoneLevels.Length - 1
                                        ' Line length is the level's share of the maximum volume
                                        ' times half the period width, rounded by the Integer
                                        ' conversion and capped at the last record. E.g. volume 60
                                        ' of a maximum 120 over 20 records gives 60/120/2*20 = 5,
                                        ' a line from nStartRec to nStartRec + 5. The busiest
                                        ' level reaches half the period.
                                        nLineEndRec = Math.Min(nStartRec + CType((afVolume(i) / fmaxvolume / 2 * nNumRecsFeeble), Integer), oDP.NumRec - 1)
                                        oPlot.PlotPriceLine(nStartRec, afMoneyZoneLevels(i), nLineEndRec, afMoneyZoneLevels(i), nLineColor, nLineStyle, nWidth)
                                    Next i

                                    ' Developing mode stops after its single histogram. Historical
                                    ' mode counts only histograms actually drawn and stops at
                                    ' nNumHistograms, so skipped periods do not use up the count.
                                    If bDeveloping Then
                                        Exit Sub
                                    Else
                                        nHistogramCount += 1
                                        If nHistogramCount >= nNumHistograms Then Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores one horizontal two-point segment from nStartRec to nEndRec at price fValue into the
    ''' parallel arrays that PlotPriceMultiPolyLine takes. nLineIndex is the fill counter; the
    ''' caller keeps the arrays and counter across calls and passes the counter to the plot call as
    ''' the line count. A counter of 0 re-allocates every array with nNumLevels slots, so resetting
    ''' it to 0 discards all earlier segments of that series.
    ''' </summary>
    Public Sub AddPlotLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fValue As Single, ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef anLineColor() As Integer,
                           ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short, ByRef nLineIndex As Integer, ByVal nLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal nNumLevels As Integer)
        Dim nLoop As Integer
        Dim nIndex As Integer

        If nLineIndex = 0 Then
            ReDim afX(nNumLevels - 1, 1)
            ReDim afY(nNumLevels - 1, 1)
            ReDim anBox(nNumLevels - 1)
            ReDim anNumPoints(nNumLevels - 1)
            ReDim anStyleIndex(nNumLevels - 1)
            ReDim anLineColor(nNumLevels - 1)
            ReDim anLineStyle(nNumLevels - 1)
            ReDim anLineWidth(nNumLevels - 1)
        End If

        ' Once every slot is filled, the X and Y coordinates shift down one place, the oldest
        ' segment drops out, and the new one goes into the last slot. This keeps the most recent
        ' nNumLevels - 1 segments plus the new one.
        If nLineIndex >= nNumLevels Then
            ' With nNumLevels 3, calls one to three fill slots 0, 1 and 2 and leave the counter at
            ' 3. A fourth call moves slots 1 and 2 down to 0 and 1 and writes slot 2. Only
            ' coordinates move; the other per-slot arrays are just overwritten at the slot
            ' written.
            nIndex = nNumLevels - 1
            For nLoop = 1 To nIndex
                afX(nLoop - 1, 0) = afX(nLoop, 0)
                afX(nLoop - 1, 1) = afX(nLoop, 1)
                afY(nLoop - 1, 0) = afY(nLoop, 0)
                afY(nLoop - 1, 1) = afY(nLoop, 1)
            Next
        Else
            nIndex = nLineIndex
        End If

        ' A negative slot index stores nothing.
        If nIndex < 0 Then
            Exit Sub
        End If

        afX(nIndex, 0) = nStartRec
        afX(nIndex, 1) = nEndRec

        afY(nIndex, 0) = fValue
        afY(nIndex, 1) = fValue

        ' Attribute arrays are checked for Nothing because a series whose counter starts above 0
        ' skips the allocation. anNumPoints has no such check and must already exist.
        If anBox Is Nothing = False Then
            anBox(nIndex) = 0
        End If

        anNumPoints(nIndex) = 2

        If anStyleIndex Is Nothing = False Then
            anStyleIndex(nIndex) = nIndex
        End If

        If anLineColor Is Nothing = False Then
            anLineColor(nIndex) = nLineColor
        End If

        If anLineStyle Is Nothing = False Then
            anLineStyle(nIndex) = nLineStyle
        End If

        If anLineWidth Is Nothing = False Then
            anLineWidth(nIndex) = nLineWidth
        End If

        ' The counter stops at nNumLevels. After that it is both the number of stored segments and
        ' the line count handed to the plot call.
        If nLineIndex <= nNumLevels - 1 Then
            nLineIndex = nLineIndex + 1
        End If

    End Sub

    ''' <summary>
    ''' Turns a per-record level series into trade signals. Consecutive records with the same
    ''' non-zero level form one run, and each run goes to TestMoneyZoneLevel. Every signal it
    ''' returns becomes a long or short marker at the signal record's close. With bPlot the cushion,
    ''' trigger and ARM lines are gathered through AddPlotLine and drawn at the end. The loop closes
    ''' a run only when the level changes, so the final run is handled after it.
    ''' </summary>
    Public Sub RunSystemSignal(ByVal bLong As Boolean, ByVal afMoneyZoneLevels() As Single, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean, ByVal fCushionSize As Single, ByVal fTriggerDistance As Single,
                               ByVal fAnchorSize As Single, ByVal nAnchorLookback As Integer, ByVal nTriggerTime As Integer, ByVal nATRPeriod As Integer, ByVal nLineColor As Integer, ByVal bBreakOutSystem As Boolean, ByVal fARMLevel As Single, ByVal bReversalSystem As Boolean)
        Dim afCushionValue() As Single = Nothing
        Dim afTrigger() As Single = Nothing
        Dim afPlotX(,) As Single
        Dim afPlotY(,) As Single
        Dim afCushionPlotX(,) As Single
        Dim afCushionPlotY(,) As Single
        Dim afTriggerPlotX(,) As Single
        Dim afTriggerPlotY(,) As Single
        Dim anBox() As Integer
        Dim anTriggerBox() As Integer
        Dim anNumPoints() As Integer
        Dim anCushionCount() As Integer
        Dim anTriggerCount() As Integer
        Dim anLineColor() As Integer
        Dim anTriggerColor() As Integer
        Dim anLineStyle() As enuLineStyle
        Dim anTriggerType() As enuLineStyle
        Dim anLineWidth() As Short
        Dim anTriggerWidth() As Short
        Dim anStyleIndex() As Short
        Dim anTriggerStyleIndex() As Short
        Dim anARMRec() As Integer = Nothing
        Dim anSignalRec() As Integer = Nothing

        Dim nARMCount As Integer
        Dim fARMValue As Single
        Dim fMoneyZoneLevel As Single

        Dim i As Integer
        Dim nStartRec As Integer
        Dim nEndRec As Integer
        Dim nLine As Integer
        Dim nCushionLineCount As Integer
        Dim nTriggerLineCount As Integer
        Dim bValidStartandEndRec As Boolean

        Dim nNumLevels As Integer

        ' Each plotted series keeps its 100 most recent segments, because AddPlotLine drops the
        ' oldest once full.
        nNumLevels = 100

        ' Leading zeros are skipped: while the held level is 0, the next element becomes the held
        ' level and starts a new run. E.g. levels 0, 0, 5, 5, 7 give a run of 5 over records 2 to
        ' 3, tested when 7 appears at record 4, and a final run of 7 from record 4.
        fMoneyZoneLevel = afMoneyZoneLevels(0)
        For i = 1 To afMoneyZoneLevels.Length - 1
            If fMoneyZoneLevel = 0 Then
                fMoneyZoneLevel = afMoneyZoneLevels(i)
                nStartRec = i
            ElseIf fMoneyZoneLevel <> afMoneyZoneLevels(i) Then
                nEndRec = i - 1
                ' TestMoneyZoneLevel returns its signals as parallel arrays trimmed to the signal
                ' count and sets fARMValue. When it returns False the arrays keep their working
                ' size and are not read here.
                bValidStartandEndRec = TestMoneyZoneLevel(bLong, fMoneyZoneLevel, oDP, fCushionSize, fTriggerDistance, fAnchorSize, nAnchorLookback, nTriggerTime, nATRPeriod, bBreakOutSystem, fARMLevel, nStartRec, nEndRec, anARMRec, anSignalRec, afTrigger, afCushionValue, fARMValue, bReversalSystem)
                If bValidStartandEndRec Then
                    ' Each signal is marked at its signal record's close. With bPlot its cushion
                    ' and trigger prices are drawn from the ARM-crossing record to the signal
                    ' record, dash-dot and solid respectively.
                    For nARMCount = 0 To anARMRec.Length - 1
                        If bLong Then
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, anSignalRec(nARMCount), oDP.Close(anSignalRec(nARMCount)), enuPCDChartZone.enuChartZonePricePlot)
                        Else
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, anSignalRec(nARMCount), oDP.Close(anSignalRec(nARMCount)), enuPCDChartZone.enuChartZonePricePlot)
                        End If
                        If bPlot Then
                            AddPlotLine(anARMRec(nARMCount), anSignalRec(nARMCount), afCushionValue(nARMCount), afCushionPlotX, afCushionPlotY, anBox, anCushionCount, anStyleIndex, anLineColor, anLineStyle, anLineWidth, nCushionLineCount, nLineColor, enuLineStyle.enuLineStyleDashDot, 1, nNumLevels)
                            AddPlotLine(anARMRec(nARMCount), anSignalRec(nARMCount), afTrigger(nARMCount), afTriggerPlotX, afTriggerPlotY, anTriggerBox, anTriggerCount, anTriggerStyleIndex, anTriggerColor, anTriggerType, anTriggerWidth, nTriggerLineCount, nLineColor, enuLineStyle.enuLineStyleSolid, 1, nNumLevels)
                        End If
                    Next
                End If

                If bPlot Then
                    ' The ARM line for the run starts one record before the run's first record and
                    ' ends at its last. fARMValue is the value TestMoneyZoneLevel computed for
                    ' this run, whether or not it found signals.
                    AddPlotLine(nStartRec - 1, nEndRec, fARMValue, afPlotX, afPlotY, anBox, anNumPoints, anStyleIndex, anLineColor, anLineStyle, anLineWidth, nLine, nLineColor, enuLineStyle.enuLineStyleDashDot, 1, nNumLevels)
                End If

                fMoneyZoneLevel = afMoneyZoneLevels(i)
                nStartRec = i
            End If
        Next

        ' The last run always extends to the final element of the level series.
        nEndRec = afMoneyZoneLevels.Length - 1
        bValidStartandEndRec = TestMoneyZoneLevel(bLong, fMoneyZoneLevel, oDP, fCushionSize, fTriggerDistance, fAnchorSize, nAnchorLookback, nTriggerTime, nATRPeriod, bBreakOutSystem, fARMLevel, nStartRec, nEndRec, anARMRec, anSignalRec, afTrigger, afCushionValue, fARMValue, bReversalSystem)
        If bValidStartandEndRec Then
            For nARMCount = 0 To anARMRec.Length - 1
                If bLong Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, anSignalRec(nARMCount), oDP.Close(anSignalRec(nARMCount)), enuPCDChartZone.enuChartZonePricePlot)
                Else
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, anSignalRec(nARMCount), oDP.Close(anSignalRec(nARMCount)), enuPCDChartZone.enuChartZonePricePlot)
                End If

                If bPlot Then
                    AddPlotLine(anARMRec(nARMCount), anSignalRec(nARMCount), afCushionValue(nARMCount), afCushionPlotX, afCushionPlotY, anBox, anCushionCount, anStyleIndex, anLineColor, anLineStyle, anLineWidth, nCushionLineCount, nLineColor, enuLineStyle.enuLineStyleDashDot, 1, nNumLevels)
                    AddPlotLine(anARMRec(nARMCount), anSignalRec(nARMCount), afTrigger(nARMCount), afTriggerPlotX, afTriggerPlotY, anTriggerBox, anTriggerCount, anTriggerStyleIndex, anTriggerColor, anTriggerType, anTriggerWidth, nTriggerLineCount, nLineColor, enuLineStyle.enuLineStyleSolid, 1, nNumLevels)
                End If
            Next
        End If

        ' Separate plot calls draw the ARM lines, the cushion lines and the trigger lines. The
        ' cushion and trigger calls are skipped when no signal added a segment to them.
        If bPlot Then
            AddPlotLine(nStartRec - 1, nEndRec, fARMValue, afPlotX, afPlotY, anBox, anNumPoints, anStyleIndex, anLineColor, anLineStyle, anLineWidth, nLine, nLineColor, enuLineStyle.enuLineStyleDashDot, 1, nNumLevels)
            oPlot.PlotPriceMultiPolyLine(afPlotX, afPlotY, anBox, anNumPoints, anStyleIndex, nLine, anLineColor, anLineStyle, anLineWidth)
            If nCushionLineCount > 0 Then
                oPlot.PlotPriceMultiPolyLine(afCushionPlotX, afCushionPlotY, anBox, anCushionCount, anStyleIndex, nCushionLineCount, anLineColor, anLineStyle, anLineWidth)
            End If
            If nTriggerLineCount > 0 Then
                oPlot.PlotPriceMultiPolyLine(afTriggerPlotX, afTriggerPlotY, anTriggerBox, anTriggerCount, anTriggerStyleIndex, nTriggerLineCount, anTriggerColor, anTriggerType, anTriggerWidth)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches records nStartRec to nEndRec for signals around one level. For each record it
    ''' checks, in order, an ARM crossing, IsValidPenetration, IsValidAnchor, and finally
    ''' IsPriceAcrossTrigger, which looks ahead for the signal record. Each hit stores the crossing
    ''' record, the signal record, and the trigger and cushion prices. It returns False when no
    ''' signal is found.
    ''' </summary>
    Friend Function TestMoneyZoneLevel(ByVal bLong As Boolean, ByVal fMoneyZoneLevel As Single, ByVal oDP As CNSDPBase, ByVal fCushionSize As Single, ByVal fTriggerDistance As Single,
                                             ByVal fAnchorSize As Single, ByVal nAnchorLookback As Integer, ByVal nTriggerTime As Integer, ByVal nATRPeriod As Integer, ByVal bBreakOutSystem As Boolean, ByVal fARMLevel As Single,
                                             ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anARMRec() As Integer, ByRef anSignalRec() As Integer, ByRef afTrigger() As Single, ByRef afCushionValue() As Single, ByRef fARMValue As Single, ByVal bReversalSystem As Boolean) As Boolean

        Dim bARMCrossed As Boolean
        Dim fAnchor As Single

        Dim fATR As Single
        Dim fCurATR As Single
        Dim nCurRec As Integer
        Dim fCushion As Single
        Dim fTrigger As Single
        Dim nSignalCount As Integer
        Dim nSignalRec As Integer

        ' Capacity starts at 11 entries, grows to 21 when the tenth signal is stored, and keeps
        ' doubling as it fills.
        ReDim anARMRec(10)
        ReDim anSignalRec(10)
        ReDim afTrigger(10)
        ReDim afCushionValue(10)

        ' The ARM distance uses the ATR at the run's first record, so fARMValue is the same for
        ' every record of the run. Cushion, trigger and anchor use the ATR at the crossing record
        ' instead.
        fATR = oDP.ATREx(nStartRec, nATRPeriod)
        For nCurRec = nStartRec To nEndRec
            'calculating ARM value and determining when ARM is broken
            If bLong Then
                ' Long ARM lies fARMLevel ATRs above the level without bBreakOutSystem and below
                ' it with it; e.g. level 100, ATR 2 and fARMLevel 0.5 give 101 or 99. Without
                ' breakout, a cross needs the low to fall below the ARM after the prior low held
                ' at or above it. With breakout, the high must rise above it after the prior high
                ' held at or below. A run's first record never counts.
                fARMValue = fMoneyZoneLevel + (fARMLevel * fATR * CInt(IIf(bBreakOutSystem, -1, 1)))
                If bBreakOutSystem Then
                    bARMCrossed = ((nCurRec > nStartRec) AndAlso ((oDP.High(nCurRec) - fARMValue) > 0) AndAlso (oDP.High(nCurRec - 1) <= fARMValue))
                Else
                    bARMCrossed = ((nCurRec > nStartRec) AndAlso ((oDP.Low(nCurRec) - fARMValue) < 0) AndAlso (oDP.Low(nCurRec - 1) >= fARMValue))
                End If
            Else
                ' Short mirrors the long case: the ARM sits below the level without breakout and
                ' above it with breakout, and the high and low tests swap.
                fARMValue = fMoneyZoneLevel - (fARMLevel * fATR * CInt(IIf(bBreakOutSystem, -1, 1)))
                If bBreakOutSystem Then
                    bARMCrossed = ((nCurRec > nStartRec) AndAlso ((oDP.Low(nCurRec) - fARMValue) < 0) AndAlso (oDP.Low(nCurRec - 1) >= fARMValue))
                Else
                    bARMCrossed = ((nCurRec > nStartRec) AndAlso ((oDP.High(nCurRec) - fARMValue) > 0) AndAlso (oDP.High(nCurRec - 1) <= fARMValue))
                End If
            End If

            If bARMCrossed AndAlso IsValidPenetration(bLong, oDP, nStartRec, nCurRec, nAnchorLookback, fARMValue, bReversalSystem) Then
                fCurATR = oDP.ATREx(nCurRec, nATRPeriod)
                ' For a long, the cushion lies below the level and the trigger above; a short
                ' reverses both. The anchor follows trade direction and flips again for breakout.
                ' E.g. long, level 100, current ATR 2, fCushionSize 1, fTriggerDistance 1.5,
                ' fAnchorSize 2 give cushion 98, trigger 103, and anchor 104, or 96 with breakout.
                fCushion = fMoneyZoneLevel - (fCushionSize * fCurATR * CInt(IIf(bLong, 1, -1)))
                fTrigger = fMoneyZoneLevel + (fTriggerDistance * fCurATR * CInt(IIf(bLong, 1, -1)))
                fAnchor = fMoneyZoneLevel + (fAnchorSize * fCurATR * CInt(IIf(bLong, 1, -1))) * CInt(IIf(bBreakOutSystem, -1, 1))
                If IsValidAnchor(bLong, fAnchor, oDP, nAnchorLookback, nStartRec, nCurRec, bBreakOutSystem) Then
                    If IsPriceAcrossTrigger(bLong, fTrigger, oDP, fCushion, nTriggerTime, nCurRec, nEndRec, bBreakOutSystem, nSignalRec) Then
                        anSignalRec(nSignalCount) = nSignalRec
                        anARMRec(nSignalCount) = nCurRec
                        afTrigger(nSignalCount) = fTrigger
                        afCushionValue(nSignalCount) = fCushion
                        nSignalCount += 1

                        If nSignalCount >= anARMRec.Length - 1 Then

                            ReDim Preserve anARMRec(2 * nSignalCount)
                            ReDim Preserve anSignalRec(2 * nSignalCount)
                            ReDim Preserve afTrigger(2 * nSignalCount)
                            ReDim Preserve afCushionValue(2 * nSignalCount)
                        End If

                        ' Scanning resumes at nSignalRec + 1 after the loop increment, so records
                        ' up to the signal record are not tested again for this level.
                        nCurRec = nSignalRec
                    End If
                End If
            End If
        Next

        ' With no signal the arrays stay at their working size; callers read them only after a
        ' True result.
        If nSignalCount = 0 Then
            Return (False)
        End If

        ' The arrays are trimmed so that their length equals the signal count. Callers loop over
        ' anARMRec.Length.
        ReDim Preserve anARMRec(nSignalCount - 1)
        ReDim Preserve anSignalRec(nSignalCount - 1)
        ReDim Preserve afTrigger(nSignalCount - 1)
        ReDim Preserve afCushionValue(nSignalCount - 1)

        Return (True)
    End Function

    ''' <summary>
    ''' Only reversal systems are filtered. The window is the nLookBack records before nCurRec,
    ''' clipped so it never starts before nStartRec; e.g. run start 10, current 30 and lookback 5
    ''' check records 25 to 29. A long fails if any low there fell below the ARM, a short if any
    ''' high rose above it, so the crossing must be the first touch in the window.
    ''' </summary>
    Private Function IsValidPenetration(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nCurRec As Integer, ByVal nLookBack As Integer, ByVal fARMValue As Single, ByVal bReversalSystem As Boolean) As Boolean
        Dim nLoop As Integer

        If Not bReversalSystem Then Return True
        If (nCurRec - nLookBack) > nStartRec Then
            nStartRec = nCurRec - nLookBack
        End If
        If bLong Then
            For nLoop = nStartRec To nCurRec - 1
                If oDP.Low(nLoop) - fARMValue < 0 Then Return (False)
            Next
        Else
            For nLoop = nStartRec To nCurRec - 1
                If oDP.High(nLoop) - fARMValue > 0 Then Return (False)
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Checks that price reached the anchor in the same clipped window IsValidPenetration uses, the
    ''' nAnchorLookback records before nCurRec. With breakout, a long needs the lowest low at or
    ''' below the anchor and a short the highest high at or above it. Without breakout, a long needs
    ''' the highest high at or above it and a short the lowest low at or below it. In the high cases
    ''' fMinimumValue holds a maximum, starting from 0.
    ''' </summary>
    Friend Function IsValidAnchor(ByVal bLong As Boolean, ByVal fAnchor As Single, ByVal oDP As CNSDPBase, ByVal nAnchorLookback As Integer, ByVal nStartRec As Integer, ByVal nCurRec As Integer, ByVal bBreakOutSystem As Boolean) As Boolean
        Dim nLoop As Integer
        Dim fMinimumValue As Single
        If (nCurRec - nAnchorLookback) > nStartRec Then
            nStartRec = nCurRec - nAnchorLookback
        End If
        If bBreakOutSystem Then
            If bLong Then fMinimumValue = Single.MaxValue
            For nLoop = nStartRec To nCurRec - 1
                If bLong Then
                    If fMinimumValue > oDP.Low(nLoop) Then fMinimumValue = oDP.Low(nLoop)
                Else
                    If fMinimumValue < oDP.High(nLoop) Then fMinimumValue = oDP.High(nLoop)
                End If
            Next
            If bLong = False Then Return (fMinimumValue >= fAnchor)
            Return (fMinimumValue <= fAnchor)
        Else
            If bLong = False Then fMinimumValue = Single.MaxValue
            For nLoop = nStartRec To nCurRec - 1
                If bLong = False Then
                    If fMinimumValue > oDP.Low(nLoop) Then fMinimumValue = oDP.Low(nLoop)
                Else
                    If fMinimumValue < oDP.High(nLoop) Then fMinimumValue = oDP.High(nLoop)
                End If
            Next
            ' E.g. a long without breakout, anchor 104 and window highs 102, 105, 103: the maximum
            ' 105 is at or above 104, so the anchor is valid.
            If bLong Then Return (fMinimumValue >= fAnchor)
            Return (fMinimumValue <= fAnchor)
        End If

    End Function

    ''' <summary>
    ''' Looks forward from the crossing record itself through up to nTriggerTime further records,
    ''' never past nEndRec; e.g. crossing 50, nTriggerTime 5 and nEndRec 80 check records 50 to 55.
    ''' The cushion is tested first on each record, so a long record whose low breaks the cushion
    ''' ends the search even if it also closes above the trigger. On failure nSignalRec is left
    ''' unchanged.
    ''' </summary>
    Friend Function IsPriceAcrossTrigger(ByVal bLong As Boolean, ByVal fTrigger As Single, ByVal oDP As CNSDPBase, ByVal fcushionValue As Single, ByVal nTriggerTime As Integer, ByVal nCurRec As Integer, ByVal nEndRec As Integer, ByVal bBreakOutSystem As Boolean, ByRef nSignalRec As Integer) As Boolean
        Dim nLoop As Integer

        If nCurRec + nTriggerTime < nEndRec Then
            nEndRec = nCurRec + nTriggerTime
        End If

        For nLoop = nCurRec To nEndRec
            If bLong Then
                If oDP.Low(nLoop) - fcushionValue < 0 Then Exit For
                If oDP.Close(nLoop) > fTrigger Then
                    nSignalRec = nLoop
                    Return (True)
                End If
            Else
                If oDP.High(nLoop) - fcushionValue > 0 Then Exit For
                If oDP.Close(nLoop) < fTrigger Then
                    nSignalRec = nLoop
                    Return (True)
                End If
            End If
        Next
        Return (False)
    End Function

    ''' <summary>
    ''' Finds the first boundary at or after nOrderEntryRec. It returns a stop range that ends the
    ''' record before that boundary and starts at a record looked up from an earlier date. It
    ''' returns False only for a boundary type with no case. With no boundary it returns True and
    ''' leaves both outputs as the caller set them.
    ''' </summary>
    Private Function GetStopRecordRange(ByVal adDate() As Date, ByVal nPeriodicity As enuPeriodicity, ByVal oDp As CNSDPBase, ByVal nOrderEntryRec As Integer, ByVal nBoundary As enuMoneyZoneBoundaries, ByRef nStopStartRec As Integer, ByRef nStopEndRec As Integer) As Boolean
        Dim nLoop2 As Integer
        Dim nloop As Integer
        Dim dtTemp As Date

        For nLoop2 = nOrderEntryRec To oDp.NumRec - 1
            ' The forward-mode reference nOrderEntryRec only affects the quarterly boundary.
            If BoundaryCrossed(adDate, nLoop2, nPeriodicity, nBoundary, nOrderEntryRec) Then
                Select Case nBoundary
                    Case enuMoneyZoneBoundaries.enuDefault
                        If nPeriodicity <= enuPeriodicity.enuPeriodMinutes Then
                            ' Intraday default: starting one day before the boundary record, the
                            ' date steps back until it is earlier than the order-entry date, and
                            ' that date is looked up. E.g. an entry on the 10th and a boundary on
                            ' the 11th give the 9th.
                            dtTemp = adDate(nLoop2).AddDays(-1)
                            Do While dtTemp.Date >= adDate(nOrderEntryRec).Date
                                dtTemp = dtTemp.AddDays(-1)
                            Loop
                            nStopStartRec = oDp.FindRecordByDate(dtTemp)
                            nStopEndRec = nLoop2 - 1
                        Else
                            ' Daily default: go back one month from the boundary record, then step
                            ' back to the 1st if the day is 2 to 9, keeping days of 10 or more.
                            ' E.g. a boundary on 3 March gives 1 February, and one on 15 March
                            ' gives 15 February. The date passes through the monthly trade
                            ' period's MakeTradeDate before the lookup.
                            dtTemp = CType(adDate(nLoop2).AddMonths(-1), Date)
                            Do Until dtTemp.Day >= 10 OrElse dtTemp.Day = 1
                                dtTemp = dtTemp.AddDays(-1)
                            Loop
                            dtTemp = oDp.TradePeriod(enuPeriodicity.enuPeriodMonthly, 1).MakeTradeDate(dtTemp)
                            nStopStartRec = oDp.FindRecordByDate(dtTemp)
                            nStopEndRec = nLoop2 - 1
                        End If

                    Case enuMoneyZoneBoundaries.enuMonthly
                        ' Same date rule as the daily default.
                        dtTemp = CType(adDate(nLoop2).AddMonths(-1), Date)
                        Do Until dtTemp.Day >= 10 OrElse dtTemp.Day = 1
                            dtTemp = dtTemp.AddDays(-1)
                        Loop
                        dtTemp = oDp.TradePeriod(enuPeriodicity.enuPeriodMonthly, 1).MakeTradeDate(dtTemp)
                        nStopStartRec = oDp.FindRecordByDate(dtTemp)
                        nStopEndRec = nLoop2 - 1

                    Case enuMoneyZoneBoundaries.enuQuartly
                        ' Same rule starting six months back, e.g. a boundary on 5 April gives 1
                        ' October.
                        dtTemp = CType(adDate(nLoop2).AddMonths(-6), Date)
                        Do Until dtTemp.Day >= 10 OrElse dtTemp.Day = 1
                            dtTemp = dtTemp.AddDays(-1)
                        Loop
                        dtTemp = oDp.TradePeriod(enuPeriodicity.enuPeriodMonthly, 1).MakeTradeDate(dtTemp)
                        nStopStartRec = oDp.FindRecordByDate(dtTemp)
                        nStopEndRec = nLoop2 - 1

                    Case enuMoneyZoneBoundaries.enuWeekly
                        ' Weekly: looks back up to seven records before the boundary for a Monday,
                        ' or for a Tuesday directly after a Friday record, and starts the range
                        ' there. The Tuesday test reads the record before the candidate, so the
                        ' scan can reach record nLoop2 - 8. If nothing matches, nStopStartRec
                        ' keeps its incoming value.
                        For nloop = 1 To 7
                            If (adDate(nLoop2 - nloop).DayOfWeek = DayOfWeek.Monday) OrElse (adDate(nLoop2 - nloop).DayOfWeek = DayOfWeek.Tuesday AndAlso adDate(nLoop2 - nloop - 1).DayOfWeek = DayOfWeek.Friday) Then
                                nStopStartRec = nLoop2 - nloop
                                Exit For
                            End If
                        Next
                        nStopEndRec = nLoop2 - 1
                    Case Else
                        Return (False)
                End Select
                ' A start of 0 or less is replaced by record 1. Either way only the first boundary
                ' found is used.
                If nStopStartRec > 0 Then Exit For
                'If no previous recs (when data start was restricted)(nTradeDateTime=0)--use earliest rec
                nStopStartRec = 1
                Exit For

            End If
        Next

        Return (True)
    End Function

    ''' <summary>
    ''' Builds two per-record series from completed periods. At each boundary the profile of the
    ''' range anchored at the next record gives a high value for afLongIndicator and a low value for
    ''' afShortIndicator at that record. Records between boundaries repeat the previous record's
    ''' values. With bForStop the scan is limited to the stop range around nOrderEntryRec. It
    ''' returns False only for data that is not time based.
    ''' </summary>
    Public Function RunMZIndicator(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal bPlot As Boolean, ByVal nOrderEntryRec As Integer, ByVal bForStop As Boolean,
                               ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean, ByVal afParams() As Single, ByVal alLineColor() As Integer,
                               ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal bMZ2 As Boolean) As Boolean
        Dim adDate() As Date
        Dim afMoneyZoneLevels() As Single
        Dim afLowTPO() As Single
        Dim afPlotX(,) As Single
        Dim afPlotY(,) As Single
        Dim afHorzPlotX(,) As Single
        Dim afHorzPlotY(,) As Single
        Dim anPlotColor() As Integer
        Dim anHorzColor() As Integer
        Dim anBox() As Integer
        Dim anHorzBox() As Integer
        Dim anPlotStyle() As enuLineStyle
        Dim anHorzStyle() As enuLineStyle
        Dim anPlotWidth() As Short
        Dim anHorzWidth() As Short
        Dim anPtCount() As Integer
        Dim anHorzPtCount() As Integer
        Dim anLineStyleIndex() As Short
        Dim anHorzLineStyleIndex() As Short
        Dim fValue As Single
        Dim fTPOIncrement As Single
        Dim fHighValue As Single
        Dim fLowValue As Single
        Dim nBoundary As enuMoneyZoneBoundaries

        Dim nEndRecs As Integer = oDP.NumRec - 1
        ' afParams layout: 0 TPO increment, 1 unit, 2 lookback above enuPeriodMinutes, 3 lookback
        ' at or below it, 4 boundary type when bMZ2. The last element is how many segments each
        ' plot series keeps. The Single values become Integer and enum values by implicit
        ' conversion under Option Strict Off.
        fTPOIncrement = afParams(0)
        Dim nEndRec As Integer
        Dim nStartRec As Integer
        Dim nLineCount As Integer
        Dim nMaxEndRec As Integer
        Dim nZoneLineCount As Integer
        Dim nHorzLineCount As Integer
        Dim nLocalLookback As Integer
        Dim nIndex As Integer
        Dim nCurRec As Integer
        Dim nMaxStartRec As Integer
        Dim nLength As Integer
        Dim nMaxVolume As Integer
        Dim nUnit As enuMoneyZoneUnit = afParams(1)
        Dim nNumLevels As Integer = afParams(afParams.Length - 1)

        nStartRec = 1

        ReDim afMoneyZoneLevels(nEndRecs)
        ReDim afLowTPO(nEndRecs)
        ReDim afLongIndicator(nEndRecs)
        ReDim afShortIndicator(nEndRecs)
        ' The output arrays are already resized before this check, so a False result still hands
        ' them back zero-filled at full length.
        If oDP.Period.TimeBased = False Then Return (False)
        If oDP.Periodicity <= enuPeriodicity.enuPeriodMinutes Then
            nLocalLookback = afParams(3)
        Else
            nLocalLookback = afParams(2)
        End If

        adDate = oDP.ArrDate()
        nEndRecs = oDP.NumRec - 1

        If bMZ2 = False Then
            nBoundary = enuMoneyZoneBoundaries.enuDefault
        Else
            nBoundary = afParams(4)
        End If
        nEndRec = nEndRecs
        'Use stop calculation if Indicator used to calculate stop
        If bForStop Then
            ' The stop range is widened to include the order-entry record; if GetStopRecordRange
            ' fails, the whole data set is scanned. With no boundary after the entry, the range
            ' keeps record 1 and the last record as set above.
            If GetStopRecordRange(adDate, oDP.Periodicity, oDP, nOrderEntryRec, nBoundary, nStartRec, nEndRec) Then
                If nEndRec < nOrderEntryRec Then nEndRec = nOrderEntryRec
                If nStartRec > nOrderEntryRec Then nStartRec = nOrderEntryRec
            Else
                nStartRec = 1
                nEndRec = nEndRecs
            End If
        End If

        ' Records outside the scanned range stay 0. The quarterly reference is the record after
        ' the last range end once that passes nStartRec.
        For nCurRec = nStartRec To nEndRec
            If BoundaryCrossed(adDate, nCurRec, oDP.Periodicity, nBoundary, IIf(nMaxEndRec > nStartRec, nMaxEndRec + 1, nStartRec)) Then

                ' Here the first output, nMaxStartRec, is the lower record and the second,
                ' nMaxEndRec, the higher.
                oIndicators.indDetermineMoneyZoneRecordRange2(oDP, nLocalLookback, enuMoneyZoneHistorical.enuHistorical, nCurRec + 1, nBoundary, nMaxStartRec, nMaxEndRec)
                If nMaxStartRec <= nMaxEndRec AndAlso nMaxStartRec >= 0 AndAlso nMaxEndRec >= 0 Then
                    ' Before new values are computed, segments for the period just ended are added
                    ' at the values set at the previous boundary. They span that boundary's record
                    ' to the record before this one, and nLineCount then moves to the new period.
                    ' At the first boundary these segments start at record 0 at the initial values
                    ' of 0.
                    If bPlot Then
                        AddPlotLine(nLineCount, nCurRec - 1, fHighValue, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor,
                                anPlotStyle, anPlotWidth, nZoneLineCount, alLineColor(0), anLineStyle(0), anLineWidth(0), nNumLevels)
                        AddPlotLine(nLineCount, nCurRec - 1, fLowValue, afHorzPlotX, afHorzPlotY, anHorzBox, anHorzPtCount, anHorzLineStyleIndex, anHorzColor, anHorzStyle,
                                anHorzWidth, nHorzLineCount, alLineColor(1), anLineStyle(1), anLineWidth(1), nNumLevels)
                        nLineCount = nCurRec - 1
                    End If

                    ' Values at the boundary record are set only when both library calls succeed.
                    ' Otherwise the record keeps 0, because boundaries do not copy the previous
                    ' record.
                    If oIndicators.indMoneyZoneScale(oDP, nMaxStartRec, nMaxEndRec, fTPOIncrement, nUnit, afMoneyZoneLevels) Then
                        If oIndicators.indMoneyZoneData(oDP, nMaxStartRec, nMaxEndRec, afMoneyZoneLevels, afLowTPO, fLowValue, fValue, fHighValue, nLength, nIndex, nMaxVolume) Then
                            afLongIndicator(nCurRec) = fHighValue
                            afShortIndicator(nCurRec) = fLowValue
                        End If
                    End If
                End If
            Else
                afLongIndicator(nCurRec) = afLongIndicator(nCurRec - 1)
                afShortIndicator(nCurRec) = afShortIndicator(nCurRec - 1)
            End If
        Next

        bSeperateArrays = False

        ' The closing segments run from the last boundary to the last record at the final values,
        ' then each series is drawn with its own call.
        If bPlot Then
            AddPlotLine(nLineCount, nEndRecs, fHighValue, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor,
                                anPlotStyle, anPlotWidth, nZoneLineCount, alLineColor(0), anLineStyle(0), anLineWidth(0), nNumLevels)
            AddPlotLine(nLineCount, nEndRecs, fLowValue, afHorzPlotX, afHorzPlotY, anHorzBox, anHorzPtCount, anHorzLineStyleIndex, anHorzColor, anHorzStyle,
                    anHorzWidth, nHorzLineCount, alLineColor(1), anLineStyle(1), anLineWidth(1), nNumLevels)

            oPlot.PlotPriceMultiPolyLine(afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, nZoneLineCount, anPlotColor, anPlotStyle, anPlotWidth)
            oPlot.PlotPriceMultiPolyLine(afHorzPlotX, afHorzPlotY, anHorzBox, anHorzPtCount, anHorzLineStyleIndex, nHorzLineCount, anHorzColor, anHorzStyle, anHorzWidth)
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Same boundary scan as RunMZIndicator over every record, but each boundary's profile comes
    ''' from indMoneyZoneVolumeData. The value it returns in nPOCVol is written to both output
    ''' series. With bPlot those values are drawn as one series of flat segments, keeping up to 1000
    ''' of them.
    ''' </summary>
    Public Function RunVolumeAtPriceIndicator(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal bPlot As Boolean, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean, ByVal afParam() As Single,
                                             ByVal alLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal bMZ2 As Boolean) As Boolean

        Dim adDate() As Date
        Dim afMoneyZoneLevels() As Single
        Dim afHighTPO() As Single
        Dim afLowTPO() As Single
        Dim afPlotX(,) As Single
        Dim afPlotY(,) As Single
        Dim anPlotColor() As Integer
        Dim anBox() As Integer
        Dim anPlotStyle() As enuLineStyle
        Dim anPlotWidth() As Short
        Dim anPtCount() As Integer
        Dim anLineStyleIndex() As Short
        Dim fmaxvolume As Single
        Dim nPOCVol As Single
        Dim fTPOIncrement As Single = afParam(0)
        Dim nEndRecs As Integer = oDP.NumRec - 1
        Dim nNumRecs As Integer
        Dim nStart As Integer
        Dim nLineCount As Integer
        Dim nLocalLookback As Integer
        Dim nLength As Integer
        Dim nCurRec As Integer
        Dim nEnd As Integer
        Dim nUnit As enuMoneyZoneUnit = afParam(1)
        ' Returns before any array is resized, so the caller's output arrays are left as they
        ' were.
        If oDP.Period.TimeBased = False Then Return (False)

        ReDim afMoneyZoneLevels(nEndRecs)
        ReDim afHighTPO(nEndRecs)
        ReDim afLongIndicator(nEndRecs)
        ReDim afShortIndicator(nEndRecs)
        If oDP.Periodicity <= enuPeriodicity.enuPeriodMinutes Then
            nLocalLookback = afParam(3)
        Else
            nLocalLookback = afParam(2)
        End If

        Dim nBoundary As enuMoneyZoneBoundaries
        If bMZ2 = False Then
            nBoundary = enuMoneyZoneBoundaries.enuDefault
        Else
            nBoundary = afParam(4)
        End If
        adDate = oDP.ArrDate()

        For nCurRec = 1 To nEndRecs
            ' The quarterly reference is the record after the last segment end, nNumRecs, which is
            ' updated in the plotting branch.
            If BoundaryCrossed(adDate, nCurRec, oDP.Periodicity, nBoundary, IIf(nNumRecs > 1, nNumRecs + 1, 1)) Then
                ' Outputs arrive as (nEnd, nStart), with nEnd the lower record as the check on the
                ' next line requires.
                oIndicators.indDetermineMoneyZoneRecordRange2(oDP, nLocalLookback, enuMoneyZoneHistorical.enuHistorical, nCurRec + 1, nBoundary, nEnd, nStart)

                If nEnd <= nStart AndAlso nEnd >= 0 AndAlso nStart >= 0 Then
                    If bPlot Then
                        ' The segment for the period just ended is added first. It sits at the
                        ' previous boundary's value and spans from the previous segment end to the
                        ' record before this boundary.
                        AddPlotLine(nNumRecs, nCurRec - 1, nPOCVol, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle, anPlotWidth,
                            nLineCount, alLineColor(0), anLineStyle(0), anLineWidth(0), 1000)
                        nNumRecs = nCurRec - 1
                    End If

                    If oIndicators.indMoneyZoneScale(oDP, nEnd, nStart, fTPOIncrement, nUnit, afMoneyZoneLevels) Then
                        If oIndicators.indMoneyZoneVolumeData(oDP, nEnd, nStart, afMoneyZoneLevels, afLowTPO, nPOCVol, nLength, fmaxvolume) Then
                            afLongIndicator(nCurRec) = nPOCVol
                            afShortIndicator(nCurRec) = nPOCVol
                        End If
                    End If
                End If
            Else
                ' Between boundaries the previous record's value is repeated. A boundary whose
                ' range or library calls fail leaves 0 at that record, and later records repeat
                ' that 0 until the next success.
                afLongIndicator(nCurRec) = afLongIndicator(nCurRec - 1)
                afShortIndicator(nCurRec) = afShortIndicator(nCurRec - 1)

            End If
        Next

        bSeperateArrays = False

        If bPlot Then
            AddPlotLine(nNumRecs, nEndRecs, nPOCVol, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                    anPlotWidth, nLineCount, alLineColor(0), anLineStyle(0), anLineWidth(0), 1000)
            oPlot.PlotPriceMultiPolyLine(afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, nLineCount, anPlotColor, anPlotStyle, anPlotWidth)
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Same scan as RunVolumeAtPriceIndicator, but it calls indMoneyZoneData and writes the value
    ''' returned in nVal to both series. The segment limit comes from the last afParam element, as
    ''' in RunMZIndicator.
    ''' </summary>
    Public Function RunValueLineIndicator(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal bPlot As Boolean, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean, ByVal afParam() As Single,
                                          ByVal alLineColorParam() As Integer, ByVal anLineStyleParam() As enuLineStyle, ByVal anLineWidthParam() As Short, ByVal bMZ2 As Boolean) As Boolean

        Dim adDate() As Date
        Dim afMoneyZoneLevels() As Single
        Dim afLowTPO() As Single
        Dim afPlotX(,) As Single
        Dim afPlotY(,) As Single
        Dim anLineColor() As Integer
        Dim anBox() As Integer
        Dim anLineStyle() As enuLineStyle
        Dim anLineWidth() As Short
        Dim anPtCount() As Integer
        Dim anLineStyleIndex() As Short
        Dim nVal As Single
        Dim fTPOIncrement As Single = afParam(0)
        Dim fHighValue As Single
        Dim fLowValue As Single
        Dim nEndRecs As Integer = oDP.NumRec - 1
        Dim nNumRecs As Integer
        Dim nEnd As Integer
        Dim nLineCount As Integer
        Dim nLocalLookback As Integer
        Dim nNumLevels As Integer
        Dim nIndex As Integer
        Dim nCurRec As Integer
        Dim nStart As Integer
        Dim nLength As Integer
        Dim nMaxVolume As Integer

        Dim nUnit As enuMoneyZoneUnit = afParam(1)
        nNumLevels = afParam(afParam.Length - 1)
        ReDim afMoneyZoneLevels(nEndRecs)
        ReDim afLowTPO(nEndRecs)
        ReDim afLongIndicator(nEndRecs)
        ReDim afShortIndicator(nEndRecs)

        If oDP.Periodicity <= enuPeriodicity.enuPeriodMinutes Then
            nLocalLookback = afParam(3)
        Else
            nLocalLookback = afParam(2)
        End If

        Dim nBoundary As enuMoneyZoneBoundaries
        If bMZ2 = False Then
            nBoundary = enuMoneyZoneBoundaries.enuDefault
        Else
            nBoundary = afParam(4)
        End If
        adDate = oDP.ArrDate()

        For nCurRec = 1 To nEndRecs
            If BoundaryCrossed(adDate, nCurRec, oDP.Periodicity, nBoundary, IIf(nNumRecs > 1, nNumRecs + 1, 1)) Then
                ' Outputs arrive as (nStart, nEnd), lower record first.
                oIndicators.indDetermineMoneyZoneRecordRange2(oDP, nLocalLookback, enuMoneyZoneHistorical.enuHistorical, nCurRec + 1, nBoundary, nStart, nEnd)

                If nStart <= nEnd AndAlso nStart >= 0 AndAlso nEnd >= 0 Then
                    If bPlot Then
                        AddPlotLine(nNumRecs, nCurRec - 1, nVal, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                                anLineWidth, nLineCount, alLineColorParam(0), anLineStyleParam(0), anLineWidthParam(0), nNumLevels)
                        nNumRecs = nCurRec - 1
                    End If

                    If oIndicators.indMoneyZoneScale(oDP, nStart, nEnd, fTPOIncrement, nUnit, afMoneyZoneLevels) Then
                        If oIndicators.indMoneyZoneData(oDP, nStart, nEnd, afMoneyZoneLevels, afLowTPO, fLowValue, nVal, fHighValue, nLength, nIndex, nMaxVolume) Then
                            afLongIndicator(nCurRec) = nVal
                            afShortIndicator(nCurRec) = nVal
                        End If
                    End If
                End If
            Else
                afLongIndicator(nCurRec) = afLongIndicator(nCurRec - 1)
                afShortIndicator(nCurRec) = afShortIndicator(nCurRec - 1)
            End If
        Next

        bSeperateArrays = False

        If bPlot Then
            AddPlotLine(nNumRecs, nEndRecs, nVal, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                anLineWidth, nLineCount, alLineColorParam(0), anLineStyleParam(0), anLineWidthParam(0), nNumLevels)
            oPlot.PlotPriceMultiPolyLine(afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, nLineCount, anLineColor, anLineStyle, anLineWidth)
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Finds price levels where the per-period values from indMoneyZoneVolumeData cluster. For each
    ''' record it reports the nearest confirmed cluster level above the close and at or below it. At
    ''' each boundary the new value joins the monitored levels with a cushion of fCushionFactor
    ''' times the indWildersVolatility series, aged levels and clusters expire, and nearby levels
    ''' merge into clusters. Between boundaries the band is recomputed only when the close leaves
    ''' it.
    ''' </summary>
    Public Function RunVolumeAtPriceConfluence(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal bPlot As Boolean, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean, ByVal afParam() As Single,
                                          ByVal alLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal bMZ2 As Boolean) As Boolean
        Dim adDate() As Date
        Dim aWV() As Single
        Dim afHighTPO() As Single
        Dim afMoneyZoneLevels() As Single
        Dim afLowTPO() As Single
        Dim afPlotX(,) As Single
        Dim afPlotY(,) As Single
        Dim anPlotColor() As Integer
        Dim anBox() As Integer
        Dim anPlotStyle() As enuLineStyle
        Dim anPlotWidth() As Short
        Dim anPtCount() As Integer
        Dim anLineStyleIndex() As Short
        Dim fmaxvolume As Single
        Dim nVal As Single
        Dim fTPOIncrement As Single = afParam(0)
        Dim fUpperValue As Single
        Dim fLowerValue As Single
        Dim nEndRec As Integer = oDP.NumRec - 1
        Dim nStart As Integer
        Dim nMaxEndRec As Integer
        Dim nLineCount As Integer
        Dim nLocalLookback As Integer
        Dim nCurRec As Integer
        Dim nLength As Integer
        Dim nMaxStartRec As Integer
        Dim nLoop As Integer
        Dim nUnit As enuMoneyZoneUnit = afParam(1)
        Dim vConfluenceValues As New Generic.List(Of MonitoredLevel)
        Dim vConfluence As New Generic.List(Of ConfluenceLevel)
        Dim vExpiredConfluence As New Generic.List(Of ConfluenceLevel)
        Dim vConfluenceLevels As New Generic.List(Of MonitoredLevel)
        ' Extra afParam slots: 5 volatility lookback, 6 how many boundaries a monitored level
        ' lasts, 7 cushion multiplier, 8 levels needed to confirm a cluster, 9 expiration limit
        ' for clusters.
        Dim nLevelLookback As Integer = afParam(5)
        Dim nExpiration As Integer = afParam(6)
        Dim fCushionFactor As Single = afParam(7)
        Dim nContributingLevels As Integer = afParam(8)
        Dim nLookFwdExp As Integer = afParam(9)

        fUpperValue = 0
        fLowerValue = 0

        ' The volatility series spans every record and is read by record index: at the current
        ' record for cushions and at a cluster's EndRec for label offsets.
        If oIndicators.indWildersVolatility(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, nLevelLookback, aWV) = False Then Return (False)
        If oDP.Period.TimeBased = False Then Return (False)

        ReDim afMoneyZoneLevels(nEndRec)
        ReDim afHighTPO(nEndRec)
        ReDim afLongIndicator(nEndRec)
        ReDim afShortIndicator(nEndRec)
        If oDP.Periodicity <= enuPeriodicity.enuPeriodMinutes Then
            nLocalLookback = afParam(3)
        Else
            nLocalLookback = afParam(2)
        End If

        Dim nBoundary As enuMoneyZoneBoundaries
        If bMZ2 = False Then
            nBoundary = enuMoneyZoneBoundaries.enuDefault
        Else
            nBoundary = afParam(4)
        End If
        adDate = oDP.ArrDate()

        For nCurRec = 1 To nEndRec
            ' Written before this record's update, so record n carries the band computed at record
            ' n - 1. Both values start at 0.
            afLongIndicator(nCurRec) = fUpperValue
            afShortIndicator(nCurRec) = fLowerValue

            ' The quarterly reference is the record after nStart, the last segment start, which
            ' moves only in the plotting branch.
            If BoundaryCrossed(adDate, nCurRec, oDP.Periodicity, nBoundary, IIf(nStart > 1, nStart + 1, 1)) Then
                oIndicators.indDetermineMoneyZoneRecordRange2(oDP, nLocalLookback, enuMoneyZoneHistorical.enuHistorical, nCurRec + 1, nBoundary, nMaxStartRec, nMaxEndRec)

                If nMaxStartRec <= nMaxEndRec AndAlso nMaxStartRec >= 0 AndAlso nMaxEndRec >= 0 Then
                    If bPlot Then
                        ' At each boundary the previous value is drawn up to the record before
                        ' this one, together with the levels consumed into clusters at the
                        ' previous boundary. Consumed levels that were already aged end at their
                        ' EndRec; the rest run to the record before this one.
                        AddPlotLine(nStart, nCurRec - 1, nVal, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                                anPlotWidth, nLineCount, alLineColor(3), anLineStyle(3), anLineWidth(3), 1000)
                        For nLoop = 0 To vConfluenceLevels.Count - 1
                            With vConfluenceLevels(nLoop)
                                If .EndRec > 0 Then
                                    AddPlotLine(.StartRec - 1, .EndRec, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                                        anPlotWidth, nLineCount, alLineColor(2), anLineStyle(2), anLineWidth(2), 1000)
                                Else
                                    AddPlotLine(.StartRec - 1, nCurRec - 1, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                                       anPlotWidth, nLineCount, alLineColor(2), anLineStyle(2), anLineWidth(2), 1000)
                                End If
                            End With
                        Next
                        nStart = nCurRec - 1
                    End If
                    If oIndicators.indMoneyZoneScale(oDP, nMaxStartRec, nMaxEndRec, fTPOIncrement, nUnit, afMoneyZoneLevels) Then
                        ' The return value is not checked. On failure, or with an invalid range,
                        ' nVal keeps the previous value, and that value is still added to the
                        ' monitored levels below.
                        oIndicators.indMoneyZoneVolumeData(oDP, nMaxStartRec, nMaxEndRec, afMoneyZoneLevels, afLowTPO, nVal, nLength, fmaxvolume)
                    End If
                End If
                'add confluence levels for this bar
                UpdateMonitoredLevels(nVal, nCurRec, nExpiration, fCushionFactor * aWV(nCurRec), vConfluenceValues)
                ' Order matters. The new value is added with counter 0 and clusters are aged
                ' before ParseLevelsforConfluence, so a fresh level that touches a cluster pulls
                ' its counter back to 0 in the same boundary. A cluster that passes its limit here
                ' expires before it can be touched.
                UpdateExpiringConfluence(nCurRec, vConfluence, vExpiredConfluence, nLookFwdExp)

                ParseLevelsforConfluence(nCurRec, nContributingLevels, vConfluenceValues, vConfluence, vConfluenceLevels)
                ' The band then uses the updated clusters, counting only those confirmed at or
                ' before this record.
                UpdateUpperLowerLevels(nCurRec, oDP.Close(nCurRec), fUpperValue, fLowerValue, vConfluence)
            Else
                'Keep identifying whether or not price is above or below previously identified levels
                If oDP.Close(nCurRec) > fUpperValue Or oDP.Close(nCurRec) < fLowerValue Then
                    ' Between boundaries the band is recomputed only when the close moves above
                    ' the upper or below the lower level. E.g. clusters at 95, 102 and 110 with
                    ' band 95 to 102: a close of 103 gives a new band from 102 to 110.
                    UpdateUpperLowerLevels(nCurRec, oDP.Close(nCurRec), fUpperValue, fLowerValue, vConfluence)
                End If
            End If
        Next

        ' Unlike the indicator routines, the two outputs differ here: upper level in
        ' afLongIndicator, lower in afShortIndicator.
        bSeperateArrays = True
        If bPlot Then
            AddPlotLine(nStart, nEndRec, nVal, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
           anPlotWidth, nLineCount, alLineColor(3), anLineStyle(3), anLineWidth(3), 1000)
            If vExpiredConfluence.Count > 0 Then
                For nLoop = 0 To vExpiredConfluence.Count - 1
                    ' Expired clusters are drawn in two parts, start to confirmation in style 0
                    ' and confirmation to expiry in style 1. The touch count is printed near the
                    ' expiry record, a quarter of the volatility below the level.
                    AddPlotLine(vExpiredConfluence(nLoop).StartRec, vExpiredConfluence(nLoop).ConfirmedRec, vExpiredConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                                anPlotWidth, nLineCount, alLineColor(0), anLineStyle(0), anLineWidth(0), 1000)
                    AddPlotLine(vExpiredConfluence(nLoop).ConfirmedRec, vExpiredConfluence(nLoop).EndRec, vExpiredConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                                anPlotWidth, nLineCount, alLineColor(1), anLineStyle(1), anLineWidth(1), 1000)
                    oPlot.PlotPriceText(vExpiredConfluence(nLoop).EndRec - 1, vExpiredConfluence(nLoop).Level - 0.25 * aWV(vExpiredConfluence(nLoop).EndRec), (vExpiredConfluence(nLoop).TouchCount))
                Next
            End If
            ' Levels consumed at the last boundary are drawn as at every boundary, running to the
            ' last record when they have no EndRec.
            For nLoop = 0 To vConfluenceLevels.Count - 1
                With vConfluenceLevels(nLoop)
                    If .EndRec > 0 Then
                        AddPlotLine(.StartRec - 1, .EndRec, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                            anPlotWidth, nLineCount, alLineColor(2), anLineStyle(2), anLineWidth(2), 1000)
                    Else
                        AddPlotLine(.StartRec - 1, nEndRec, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                          anPlotWidth, nLineCount, alLineColor(2), anLineStyle(2), anLineWidth(2), 1000)
                    End If
                End With
            Next
            If vConfluence.Count > 0 Then
                For nLoop = 0 To vConfluence.Count - 1
                    ' Active clusters run to the last record. Their label sits at the record
                    ' before it, offset by the volatility at the cluster's EndRec.
                    AddPlotLine(vConfluence(nLoop).StartRec, vConfluence(nLoop).ConfirmedRec, vConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                            anPlotWidth, nLineCount, alLineColor(0), anLineStyle(0), anLineWidth(0), 1000)
                    AddPlotLine(vConfluence(nLoop).ConfirmedRec, nEndRec, vConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anPlotColor, anPlotStyle,
                            anPlotWidth, nLineCount, alLineColor(1), anLineStyle(1), anLineWidth(1), 1000)
                    oPlot.PlotPriceText(nEndRec - 1, (vConfluence(nLoop).Level - 0.25 * aWV(vConfluence(nLoop).EndRec)), vConfluence(nLoop).TouchCount)
                Next
            End If
            oPlot.PlotPriceMultiPolyLine(afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, nLineCount, anPlotColor, anPlotStyle, anPlotWidth)
        End If

        Return (True)

    End Function
    ''' <summary>
    ''' Same cluster tracking, band output and plotting as RunVolumeAtPriceConfluence, but each
    ''' boundary's value is the nVal returned by indMoneyZoneData. It finishes by forcing a garbage
    ''' collection and waiting for pending finalizers.
    ''' </summary>
    Public Function RunValueLineConfluence(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal bPlot As Boolean, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean, ByVal afParam() As Single,
                                         ByVal alLineColorParam() As Integer, ByVal anLineStyleParam() As enuLineStyle, ByVal anLineWidthParam() As Short, ByVal bMZ2 As Boolean) As Boolean
        Dim adDate() As Date
        Dim aWV() As Single
        Dim afLowTPO() As Single
        Dim afMoneyZoneLevels() As Single
        Dim afPlotX(,) As Single
        Dim afPlotY(,) As Single
        Dim anLineColor() As Integer
        Dim anBox() As Integer
        Dim anLineStyle() As enuLineStyle
        Dim anLineWidth() As Short
        Dim anPtCount() As Integer
        Dim anLineStyleIndex() As Short
        Dim fCushionFactor As Single
        Dim fLowerValue As Single
        Dim nVal As Single
        Dim fTPOIncrement As Single = afParam(0)
        Dim fUpperValue As Single
        Dim fHighValue As Single
        Dim fLowValue As Single
        Dim nEndRec As Integer = oDP.NumRec - 1
        Dim nStart As Integer
        Dim nMaxEndRec As Integer
        Dim nLineCount As Integer
        Dim nLocalLookback As Integer
        Dim nIndex As Integer
        Dim nCurRec As Integer
        Dim nMaxStartRec As Integer
        Dim nLoop As Integer
        Dim nUnit As enuMoneyZoneUnit = afParam(1)
        Dim nMaxVolume As Integer
        Dim nLength As Integer
        Dim vConfluenceValues As New Generic.List(Of MonitoredLevel)
        Dim vConfluence As New Generic.List(Of ConfluenceLevel)
        Dim vExpiredConfluence As New Generic.List(Of ConfluenceLevel)
        Dim vConfluenceLevels As New Generic.List(Of MonitoredLevel)
        Dim nLevelLookback As Integer = afParam(5)
        Dim nExpiration As Integer = afParam(6)
        fCushionFactor = afParam(7)
        Dim nContributingLevels As Integer = afParam(8)
        Dim nLookFwdExp As Integer = afParam(9)

        fUpperValue = 0
        fLowerValue = 0

        If oIndicators.indWildersVolatility(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, nLevelLookback, aWV) = False Then Return (False)

        ReDim afMoneyZoneLevels(nEndRec)
        ReDim afLowTPO(nEndRec)
        ReDim afLongIndicator(nEndRec)
        ReDim afShortIndicator(nEndRec)
        If oDP.Periodicity <= enuPeriodicity.enuPeriodMinutes Then
            nLocalLookback = afParam(3)
        Else
            nLocalLookback = afParam(2)
        End If

        Dim nBoundary As enuMoneyZoneBoundaries
        If bMZ2 = False Then
            nBoundary = enuMoneyZoneBoundaries.enuDefault
        Else
            nBoundary = afParam(4)
        End If
        adDate = oDP.ArrDate()

        For nCurRec = 1 To nEndRec
            ' As in RunVolumeAtPriceConfluence, each record carries the band from the record
            ' before; both values start at 0.
            afLongIndicator(nCurRec) = fUpperValue
            afShortIndicator(nCurRec) = fLowerValue
            If BoundaryCrossed(adDate, nCurRec, oDP.Periodicity, nBoundary, IIf(nStart > 1, nStart + 1, 1)) Then
                oIndicators.indDetermineMoneyZoneRecordRange2(oDP, nLocalLookback, enuMoneyZoneHistorical.enuHistorical, nCurRec + 1, nBoundary, nMaxStartRec, nMaxEndRec)

                If nMaxStartRec <= nMaxEndRec AndAlso nMaxStartRec >= 0 AndAlso nMaxEndRec >= 0 Then
                    If bPlot Then
                        AddPlotLine(nStart, nCurRec - 1, nVal, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                                anLineWidth, nLineCount, alLineColorParam(3), anLineStyleParam(3), anLineWidthParam(3), 1000)
                        For nLoop = 0 To vConfluenceLevels.Count - 1
                            With vConfluenceLevels(nLoop)
                                If .EndRec > 0 Then
                                    AddPlotLine(.StartRec - 1, .EndRec, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                                        anLineWidth, nLineCount, alLineColorParam(2), anLineStyleParam(2), anLineWidthParam(2), 1000)
                                Else
                                    AddPlotLine(.StartRec - 1, nCurRec - 1, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                                           anLineWidth, nLineCount, alLineColorParam(2), anLineStyleParam(2), anLineWidthParam(2), 1000)
                                End If
                            End With
                        Next
                        nStart = nCurRec - 1
                    End If
                    If oIndicators.indMoneyZoneScale(oDP, nMaxStartRec, nMaxEndRec, fTPOIncrement, nUnit, afMoneyZoneLevels) Then
                        ' The result is not checked. On failure, or with an invalid range, nVal
                        ' keeps the previous boundary's value and is still added to the monitored
                        ' levels below.
                        oIndicators.indMoneyZoneData(oDP, nMaxStartRec, nMaxEndRec, afMoneyZoneLevels, afLowTPO, fLowValue, nVal, fHighValue, nLength, nIndex, nMaxVolume)
                    End If
                End If
                'add confluence levels for this bar
                UpdateMonitoredLevels(nVal, nCurRec, nExpiration, fCushionFactor * aWV(nCurRec), vConfluenceValues)
                UpdateExpiringConfluence(nCurRec, vConfluence, vExpiredConfluence, nLookFwdExp)

                ParseLevelsforConfluence(nCurRec, nContributingLevels, vConfluenceValues, vConfluence, vConfluenceLevels)
                UpdateUpperLowerLevels(nCurRec, oDP.Close(nCurRec), fUpperValue, fLowerValue, vConfluence)
            Else
                'Keep identifying whether or not price is above or below previously identified levels
                If oDP.Close(nCurRec) > fUpperValue Or oDP.Close(nCurRec) < fLowerValue Then
                    UpdateUpperLowerLevels(nCurRec, oDP.Close(nCurRec), fUpperValue, fLowerValue, vConfluence)
                End If
            End If
        Next

        bSeperateArrays = True
        If bPlot Then
            AddPlotLine(nStart, nEndRec, nVal, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
              anLineWidth, nLineCount, alLineColorParam(3), anLineStyleParam(3), anLineWidthParam(3), 1000)
            If vExpiredConfluence.Count > 0 Then
                For nLoop = 0 To vExpiredConfluence.Count - 1
                    AddPlotLine(vExpiredConfluence(nLoop).StartRec, vExpiredConfluence(nLoop).ConfirmedRec, vExpiredConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                                anLineWidth, nLineCount, alLineColorParam(0), anLineStyleParam(0), anLineWidthParam(0), 1000)
                    AddPlotLine(vExpiredConfluence(nLoop).ConfirmedRec, vExpiredConfluence(nLoop).EndRec, vExpiredConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                            anLineWidth, nLineCount, alLineColorParam(1), anLineStyleParam(1), anLineWidthParam(1), 1000)
                    oPlot.PlotPriceText(vExpiredConfluence(nLoop).EndRec - 1, vExpiredConfluence(nLoop).Level - 0.25 * aWV(vExpiredConfluence(nLoop).EndRec), (vExpiredConfluence(nLoop).TouchCount))
                Next
            End If
            For nLoop = 0 To vConfluenceLevels.Count - 1
                With vConfluenceLevels(nLoop)
                    If .EndRec > 0 Then
                        AddPlotLine(.StartRec - 1, .EndRec, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                                anLineWidth, nLineCount, alLineColorParam(2), anLineStyleParam(2), anLineWidthParam(2), 1000)
                    Else
                        AddPlotLine(.StartRec - 1, nEndRec, .Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                              anLineWidth, nLineCount, alLineColorParam(2), anLineStyleParam(2), anLineWidthParam(2), 1000)
                    End If
                End With
            Next
            If vConfluence.Count > 0 Then
                For nLoop = 0 To vConfluence.Count - 1
                    AddPlotLine(vConfluence(nLoop).StartRec, vConfluence(nLoop).ConfirmedRec, vConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                            anLineWidth, nLineCount, alLineColorParam(0), anLineStyleParam(0), anLineWidthParam(0), 1000)
                    AddPlotLine(vConfluence(nLoop).ConfirmedRec, nEndRec, vConfluence(nLoop).Level, afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, anLineColor, anLineStyle,
                            anLineWidth, nLineCount, alLineColorParam(1), anLineStyleParam(1), anLineWidthParam(1), 1000)
                    oPlot.PlotPriceText(nEndRec - 1, (vConfluence(nLoop).Level - 0.25 * aWV(vConfluence(nLoop).EndRec)), vConfluence(nLoop).TouchCount)
                Next
            End If
            oPlot.PlotPriceMultiPolyLine(afPlotX, afPlotY, anBox, anPtCount, anLineStyleIndex, nLineCount, anLineColor, anLineStyle, anLineWidth)
        End If
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        Return (True)

    End Function

    ''' <summary>
    ''' Called once per boundary, so ExpirationCounter counts boundaries, not records. Each level
    ''' ages by one, and a level aging for the first time gets EndRec set to this record, where its
    ''' plotted segment ends. Levels reaching nLookback are dropped, then the new level is appended
    ''' at counter 0. E.g. with nLookback 3, a level added at boundary A is 1 at B, 2 at C, and
    ''' removed at D unless consumed first.
    ''' </summary>
    Private Function UpdateMonitoredLevels(ByVal fLevel As Single, ByVal nRec As Integer, ByVal nLookback As Integer, ByVal fCushion As Single, ByRef oMonitoredLevels As Generic.List(Of MonitoredLevel)) As Boolean
        Dim oMonitoredLevel As MonitoredLevel
        Dim nLoop As Integer

        nLoop = 0
        For nloop2 As Integer = 0 To oMonitoredLevels.Count - 1
            With oMonitoredLevels(nloop2)
                .ExpirationCounter = .ExpirationCounter + 1
                If oMonitoredLevels(nloop2).ExpirationCounter = 1 Then
                    oMonitoredLevels(nloop2).EndRec = nRec
                End If
            End With
        Next
        While nLoop < oMonitoredLevels.Count
            If oMonitoredLevels(nLoop).ExpirationCounter >= nLookback Then
                oMonitoredLevels.RemoveAt(nLoop)
            Else
                nLoop = nLoop + 1
            End If
        End While

        oMonitoredLevel = New MonitoredLevel
        oMonitoredLevel.Level = fLevel
        oMonitoredLevel.StartRec = nRec
        oMonitoredLevel.EndRec = 0
        oMonitoredLevel.ExpirationCounter = 0
        ' A zero cushion falls back to 1% of the level, e.g. 0.5 for a level of 50.
        oMonitoredLevel.Cushion = IIf(fCushion = 0, 0.01 * fLevel, fCushion)
        oMonitoredLevels.Add(oMonitoredLevel)
        Return True

    End Function

    ''' <summary>
    ''' Ages each active cluster by one boundary and moves those past nTimetoExpiration to the
    ''' expired list, with EndRec set to this record. E.g. with a limit of 2, a cluster at counter 2
    ''' goes to 3 and expires. The index advances only when nothing was removed, because RemoveAt
    ''' shifts the next item into the current slot.
    ''' </summary>
    Private Function UpdateExpiringConfluence(ByVal nRec As Integer, ByRef oConfluenceLevels As Generic.List(Of ConfluenceLevel), ByRef oExpiredLevels As Generic.List(Of ConfluenceLevel), ByVal nTimetoExpiration As Integer) As Boolean
        Dim nLoop As Integer
        nLoop = 0
        While nLoop < oConfluenceLevels.Count
            With oConfluenceLevels(nLoop)
                .ExpirationCounter = .ExpirationCounter + 1
                If oConfluenceLevels(nLoop).ExpirationCounter > nTimetoExpiration Then
                    oConfluenceLevels(nLoop).EndRec = nRec
                    oExpiredLevels.Add(oConfluenceLevels(nLoop))
                    oConfluenceLevels.RemoveAt(nLoop)
                Else
                    nLoop = nLoop + 1
                End If
            End With
        End While
        Return True

    End Function

    ''' <summary>
    ''' Makes two passes over the monitored levels, consuming each level it uses. First, a level
    ''' within an existing cluster's cushion joins the first such cluster: the cluster's EndRec
    ''' becomes the level's StartRec, its counter drops to the smaller of the two, and TouchCount
    ''' rises. Second, the remaining levels are grouped into new clusters. oContributingLevels is
    ''' cleared at the start and then lists every level consumed in this call, for the caller's
    ''' plotting.
    ''' </summary>
    Private Function ParseLevelsforConfluence(ByVal nRec As Integer, ByVal nMinLevels As Integer, ByVal oMonitoredLevels As Generic.List(Of MonitoredLevel), ByRef oConfluenceLevels As Generic.List(Of ConfluenceLevel),
                    ByRef oContributingLevels As Generic.List(Of MonitoredLevel)) As Boolean
        Dim bLevelFound As Boolean
        Dim oConfluenceLevel As ConfluenceLevel
        Dim nLoop As Integer, nLoop2 As Integer
        Dim nLevel As Single
        Dim nLoop3 As Integer
        Dim vConfluenceMonitors As New Generic.List(Of MonitoredLevel)
        Dim nCushion As Single
        oContributingLevels.Clear()

        nLoop = 0
        While nLoop < oMonitoredLevels.Count
            bLevelFound = False
            'First see if this value is within cushion of an existing Confluence Level
            For nLoop2 = 0 To oConfluenceLevels.Count - 1
                ' The match uses the cluster's cushion, not the monitored level's.
                If Math.Abs(oMonitoredLevels(nLoop).Level - oConfluenceLevels(nLoop2).Level) < oConfluenceLevels(nLoop2).Cushion Then
                    'add to the end of the Confluence Level
                    oConfluenceLevels(nLoop2).EndRec = oMonitoredLevels(nLoop).StartRec
                    oConfluenceLevels(nLoop2).ExpirationCounter = Math.Min(oConfluenceLevels(nLoop2).ExpirationCounter, oMonitoredLevels(nLoop).ExpirationCounter)
                    With oConfluenceLevels(nLoop2)
                        .TouchCount = .TouchCount + 1
                    End With
                    'add to the contributing levels array for plotting
                    oContributingLevels.Add(oMonitoredLevels(nLoop))
                    'remove this monitored level
                    oMonitoredLevels.RemoveAt(nLoop)
                    bLevelFound = True
                    Exit For
                End If
            Next
            'if a value was removed we need to skip the increment of the while loop
            If Not bLevelFound Then
                nLoop = nLoop + 1
            End If
        End While

        'Now see if any of the remaining values will trigger a new Confluence Level
        nLoop = 0
        While nLoop < oMonitoredLevels.Count
            vConfluenceMonitors.Clear()
            bLevelFound = False
            nLevel = 0 : nCushion = 0

            ' Levels within the current level's cushion are gathered in list order, including the
            ' current level itself when its cushion is positive. Once nMinLevels are gathered,
            ' their average becomes a new cluster confirmed at nRec, with the first gathered
            ' level's start and counter and the widest cushion. E.g. nMinLevels 2 with levels 100
            ' and 100.5, cushion 1, give a cluster at 100.25.
            For nLoop2 = 0 To oMonitoredLevels.Count - 1
                If Math.Abs(oMonitoredLevels(nLoop).Level - oMonitoredLevels(nLoop2).Level) < oMonitoredLevels(nLoop).Cushion Then
                    'add this MonitoredLevel to vConfluenceMonitors and sum the level
                    vConfluenceMonitors.Add(oMonitoredLevels(nLoop2))
                    nLevel = nLevel + oMonitoredLevels(nLoop2).Level
                    nCushion = Math.Max(nCushion, oMonitoredLevels(nLoop2).Cushion)
                    'if vConfluenceMonitors.Count >=nMinLevels we have found a new Confluence level
                    If vConfluenceMonitors.Count >= nMinLevels Then
                        'compute the average level
                        nLevel = nLevel / vConfluenceMonitors.Count
                        'create the new Confluence Level
                        oConfluenceLevel = New ConfluenceLevel
                        oConfluenceLevel.Level = nLevel
                        oConfluenceLevel.StartRec = vConfluenceMonitors.Item(0).StartRec
                        oConfluenceLevel.ExpirationCounter = vConfluenceMonitors.Item(0).ExpirationCounter
                        oConfluenceLevel.Cushion = nCushion
                        oConfluenceLevel.ConfirmedRec = nRec
                        oConfluenceLevel.TouchCount = 0
                        'now see if any more monitored Levels can be consumed into the Confluence Level
                        nLoop3 = 0
                        ' Every monitored level within nCushion of the average is then consumed,
                        ' each adding one touch, so TouchCount starts at the number consumed. In
                        ' the example, 100 and 100.5 are consumed and a level at 103 is not,
                        ' giving 2.
                        While nLoop3 < oMonitoredLevels.Count
                            If Math.Abs(nLevel - oMonitoredLevels(nLoop3).Level) < nCushion Then
                                oConfluenceLevel.EndRec = oMonitoredLevels(nLoop3).StartRec
                                oConfluenceLevel.Cushion = Math.Max(oConfluenceLevel.Cushion, oMonitoredLevels(nLoop3).Cushion)
                                oConfluenceLevel.ExpirationCounter = Math.Min(oConfluenceLevel.ExpirationCounter, oMonitoredLevels(nLoop3).ExpirationCounter)

                                With oConfluenceLevel
                                    .TouchCount = .TouchCount + 1
                                End With
                                oContributingLevels.Add(oMonitoredLevels(nLoop3))
                                oMonitoredLevels.RemoveAt(nLoop3)
                            Else
                                nLoop3 = nLoop3 + 1
                            End If
                        End While
                        oConfluenceLevels.Add(oConfluenceLevel)
                        bLevelFound = True
                        Exit For
                    End If
                End If
            Next
            ' After a new cluster the same index is tried again, since the consumed levels were
            ' removed; otherwise the next level is tried.
            If Not bLevelFound Then
                nLoop = nLoop + 1
            End If
        End While
        Return True

    End Function

    ''' <summary>
    ''' Recomputes the band from scratch over clusters confirmed at or before nRec. The nearest
    ''' level strictly above fClose becomes fUpper and the nearest at or below it becomes fLower.
    ''' With none above, fUpper is LargestSingle; with none below, fLower is 0. E.g. clusters at 95,
    ''' 100 and 110 with a close of 100 give lower 100 and upper 110.
    ''' </summary>
    Private Function UpdateUpperLowerLevels(ByVal nRec As Integer, ByVal fClose As Single, ByRef fUpper As Single, ByRef fLower As Single, ByRef oConfluenceLevels As Generic.List(Of ConfluenceLevel)) As Boolean
        Dim nLoop As Integer

        fUpper = LargestSingle
        fLower = 0

        For nLoop = 0 To oConfluenceLevels.Count - 1
            If nRec >= oConfluenceLevels(nLoop).ConfirmedRec Then
                If oConfluenceLevels(nLoop).Level > fClose Then
                    fUpper = Math.Min(fUpper, oConfluenceLevels(nLoop).Level)
                Else
                    fLower = Math.Max(fLower, oConfluenceLevels(nLoop).Level)
                End If
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Container to hold information on Confluence Level (used by NSDP Indicators)
    ''' </summary>
    Private Class ConfluenceLevel

        ''' <summary>
        ''' Start record of the first level gathered into the cluster.
        ''' </summary>
        Public StartRec As Integer
        ''' <summary>
        ''' While active, the StartRec of the latest level to join; on expiry it is set to the
        ''' expiry record.
        ''' </summary>
        Public EndRec As Integer
        ''' <summary>
        ''' Record at which the cluster was created. It counts for the band from this record on, and
        ''' its plotted line changes style here.
        ''' </summary>
        Public ConfirmedRec As Integer
        ''' <summary>
        ''' Average of the levels that formed the cluster; later touches do not move it.
        ''' </summary>
        Public Level As Single
        ''' <summary>
        ''' Boundaries since creation or since the youngest joining level, since each touch takes
        ''' the smaller counter. Past the look-forward limit the cluster expires.
        ''' </summary>
        Public ExpirationCounter As Integer
        ''' <summary>
        ''' Largest cushion among joining levels; a monitored level within this distance of Level
        ''' joins the cluster.
        ''' </summary>
        Public Cushion As Single
        ''' <summary>
        ''' Number of levels consumed into the cluster, printed beside it on the chart.
        ''' </summary>
        Public TouchCount As Integer

    End Class

    ''' <summary>
    ''' Container to hold information on Monitored Level (used by NSDP Indicators)
    ''' </summary>
    Private Class MonitoredLevel

        ''' <summary>
        ''' Record of the boundary whose value produced the level.
        ''' </summary>
        Public StartRec As Integer
        ''' <summary>
        ''' 0 until the next boundary ages the level, then that boundary's record.
        ''' </summary>
        Public EndRec As Integer
        ''' <summary>
        ''' Per-period value taken at the boundary.
        ''' </summary>
        Public Level As Single
        ''' <summary>
        ''' Boundaries since the level was added; at the monitored-level limit it is removed.
        ''' </summary>
        Public ExpirationCounter As Integer
        ''' <summary>
        ''' Distance within which other levels count as the same price, taken from the volatility
        ''' cushion or 1% of the level.
        ''' </summary>
        Public Cushion As Single

    End Class

End Module
