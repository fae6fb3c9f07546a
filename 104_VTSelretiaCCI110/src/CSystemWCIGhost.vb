' Detects a CCI ghost pattern by following alternating CCI swing highs and lows and signalling
' when the CCI breaks a trendline through recent pivots. CreatePlot runs RunSignals over all
' records with drawing on, while CreateSignals runs it over a given range with drawing off and no
' plot object. RunSignals computes the CCI, seeds one pivot, then makes a single pass over the
' bars. On each bar it tests the entry rules against the pivots confirmed so far, then either
' extends the forming swing or, after a retreat beyond Pivot Sense, pushes it into a three-deep
' history of highs or lows. Drawing adds zigzags, trendlines and the clipped CCI.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemWCIGhost
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Selretia CCI Ghost", "WCIGHOST", "Tracks CCI pivots and signals when the CCI breaks the trendline through the last two highs (long) or lows (short) once the ghost pattern has formed.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Defaults are 14 CCI periods, Pivot Sense 30, Exit Magnitude 20 and Inner Threshold 100.
        ' The three display slots map to anColor(0) for the CCI and trendlines, anColor(1) for the
        ' long zigzag and anColor(2) for the short zigzag.
        InitializeParameters(4, New String() {"CCI Periods", "Pivot Sense", "Exit Magnitude", "Inner Threshold"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 30, 20, 100})
        InitializeDisplaySettings(3, New String() {"Ghost Trendline", "Long Ghost", "Short Ghost"})
    End Sub

    'NAME: Selretia CCI Ghost with both CCI & WCI
    'DESCRIPTION: Code to look for potential buy / sell signal on ghost.  Ghost among this code is "bottom left hand peak" and "height right hand peak".
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sErr As String = String.Empty

        Try
            ' Call Run_Signals subroutine
            RunSignals(0, oDP.NumRec - 1, CInt(ParameterValue(0)), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CInt(ParameterValue(3)), oDP, oSignals, oIndicators, oPlot, True, Me.manLineColor, Me.manLineStyle, Me.manLineWidth)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Trend Indicator - Selretia CCI Ghost
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sErr As String = String.Empty

        Try
            ' Call Run_Signals subroutine
            RunSignals(nStartRec, nEndRec, CInt(ParameterValue(0)), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CInt(ParameterValue(3)), oDP, oSignals, oIndicators, Nothing, False, Me.manLineColor, Me.manLineStyle, Me.manLineWidth)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Trend Indicator - Selretia CCI Ghost
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sErr As String = String.Empty

        Try
            'Determine the beginning bar for printing or calculating signals
            Return CInt(afMaxParam(0))
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    'NAME: Trend Indicator - Selretia CCI Ghost
    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nCCIPeriods As Integer, ByVal nPivotSense As Integer, ByVal fExitMagnitude As Single, ByVal fInnerThreshold As Single, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)

        Dim afIndicator() As Single
        Dim afHighPlotData() As Single
        ' Both plot-limit arrays are indexed by record from 0 to nEndRec, and only records from
        ' nStartPlotRec on receive the ±300 limits.
        Dim afLowPlotData(nEndRec) As Single
        Dim bBuyRule1 As Boolean, bBuyRule2 As Boolean, bBuyRule3 As Boolean
        Dim bShortRule1 As Boolean, bShortRule2 As Boolean, bShortRule3 As Boolean
        ' The MaxLine values hold the last three confirmed CCI highs and the MinLine values the
        ' last three confirmed lows, with 1 as the newest. Each is seeded at the opposite end of
        ' the ±300 plot range.
        Dim fLongBuyMaxLine1 As Single = -300.0!                    'used to set the ghost line one last highest point for long buy signal
        Dim fLongBuyMaxLine2 As Single = -300.0!                    'used to set the ghost line two last highest point for long buy signal
        Dim fLongBuyMaxLine3 As Single = -300.0!                    'used to set the ghost line three last highest point for long buy signal
        Dim fLongBuyCurrentLineHeightPoint As Single                'used to plot the current ghost line one height point for long buy signal
        Dim fShortBuyMinLine1 As Single = 300.0!                    'used to set the ghost line one last lowest point for short buy signal
        Dim fShortBuyMinLine2 As Single = 300.0!                    'used to set the ghost line two last lowest point for short buy signal
        Dim fShortBuyMinLine3 As Single = 300.0!                    'used to set the ghost line three last lowest point for short buy signal
        Dim fShortBuyCurrentLineHeightPoint As Single               'used to plot the current ghost line one height point for short buy signal
        Dim fCurrentPivot As Single                                 'CCI value of the pivot currently being tracked
        Dim nRec As Integer
        ' nPivotVal is 1 while an upswing toward a high is being tracked and -1 while a downswing
        ' toward a low is being tracked.
        Dim nPivotVal As Integer
        ' The H and L record fields move in step with the matching MaxLine and MinLine values
        ' whenever a swing is confirmed.
        Dim nPivotRecH1 As Integer = 0, nPivotRecL1 As Integer = 0
        Dim nPivotRecH2 As Integer = 0, nPivotRecL2 As Integer = 0
        Dim nPivotRecH3 As Integer = 0, nPivotRecL3 As Integer = 0
        Dim nNoOfDataToProcess As Integer
        Dim nStartPlotRec As Integer
        Dim nEndPlotRec As Integer                                  'record of the pivot currently being tracked
        Dim bEraseLongBuyMaxLine1 As Boolean                        'used to indicate erase the ghost lines on the chart if the current CCI exceed all ghost lines
        Dim bEraseShortBuyMinLine1 As Boolean                       'used to indicate erase the ghost lines on the chart if the current CCI lower ALL ghost lines

        'Initialize indicator arrays
        ReDim afHighPlotData(nEndRec)

        'Set the number of records that have to be created
        nNoOfDataToProcess = nEndRec - nStartRec + 1

        'Set the first record that can be plotted
        nStartPlotRec = nStartRec + 2 * nCCIPeriods

        'Check to ensure there are enough records to run the calculations
        If nStartPlotRec >= nEndRec Then
            ' With 14 periods and nStartRec 0, signals need nEndRec above 28; shorter ranges
            ' produce nothing.
            Exit Sub
        End If

        'Load indicators arrays
        If Not oIndicators.indCCI(nStartRec, nNoOfDataToProcess, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, nCCIPeriods, afIndicator) Then Exit Sub

        'Initialize all the indicator values that cannot be plotted
        For nRec = nStartRec To nStartPlotRec - 1
            ' The zeroed range includes nStartPlotRec − 1, so the seeding step below compares the
            ' first live CCI with 0 and stores a seeded pivot of −30 or +30.
            afIndicator(nRec) = 0
        Next

        'Initalize the plot array
        For nRec = nStartPlotRec To nEndRec
            afHighPlotData(nRec) = 300
            afLowPlotData(nRec) = -300
        Next

        'Initialize peaks - be sure to look at the first day
        If afIndicator(nStartPlotRec) > afIndicator(nStartPlotRec - 1) Then
            ' If the first live CCI is above the zeroed previous bar, the walk starts in an
            ' upswing with a seeded low of 0 − 30 = −30 at nStartPlotRec − 1. Otherwise it starts
            ' in a downswing with a seeded high of +30 there. Either way the first bar becomes the
            ' forming extreme.
            nPivotVal = 1
            nPivotRecL1 = nStartPlotRec - 1
            fShortBuyMinLine1 = afIndicator(nStartPlotRec - 1) - 30.0!
            fCurrentPivot = afIndicator(nStartPlotRec)
            nEndPlotRec = nStartPlotRec
        Else
            nPivotVal = -1
            nPivotRecH1 = nStartPlotRec - 1
            fLongBuyMaxLine1 = afIndicator(nStartPlotRec - 1) + 30.0!
            fCurrentPivot = afIndicator(nStartPlotRec)
            nEndPlotRec = nStartPlotRec
        End If

        'Create signals - from startplotrec to nendrec
        For nRec = nStartPlotRec To nEndRec

            If nPivotRecL1 - nPivotRecL2 > 0 Then
                ' This extends the line through the two latest lows, (L2, Min2) and (L1, Min1), to
                ' bar nRec. With L2 = 40 at −120, L1 = 50 at −80 and nRec 55, it gives 40 × 15 /
                ' 10 − 120 = −60. Zero is used while L1 is not after L2.
                fShortBuyCurrentLineHeightPoint = (fShortBuyMinLine1 - fShortBuyMinLine2) * (nRec - nPivotRecL2) / (nPivotRecL1 - nPivotRecL2) + fShortBuyMinLine2
            Else
                fShortBuyCurrentLineHeightPoint = 0
            End If
            If nPivotRecH1 - nPivotRecH2 > 0 Then
                ' The same extension through the two latest highs gives the line that a long entry
                ' must cross upward.
                fLongBuyCurrentLineHeightPoint = (fLongBuyMaxLine1 - fLongBuyMaxLine2) * (nRec - nPivotRecH2) / (nPivotRecH1 - nPivotRecH2) + fLongBuyMaxLine2
            Else
                fLongBuyCurrentLineHeightPoint = 0
            End If

            ' Long pattern, upswing case: the middle of the last three lows, Min2, sits more than
            ' 30 below both Min1 and Min3. The margin is a fixed 30, not Pivot Sense.
            bBuyRule1 = nPivotVal = 1 And fShortBuyMinLine1 > fShortBuyMinLine2 + 30 And fShortBuyMinLine3 > fShortBuyMinLine2 + 30
            ' Long pattern, downswing case: the latest confirmed low, Min1, sits more than 30
            ' below both Min2 and the trough still forming in fCurrentPivot.
            bBuyRule1 = bBuyRule1 Or (nPivotVal = -1 And fCurrentPivot > fShortBuyMinLine1 + 30 And fShortBuyMinLine2 > fShortBuyMinLine1 + 30)
            ' Short patterns mirror these on highs. In an upswing, Max1 tops both Max2 and the
            ' forming peak by over 30; in a downswing, Max2 tops Max1 and Max3 by over 30.
            bShortRule1 = nPivotVal = 1 And fCurrentPivot < fLongBuyMaxLine1 - 30 And fLongBuyMaxLine2 < fLongBuyMaxLine1 - 30
            bShortRule1 = bShortRule1 Or (nPivotVal = -1 And fLongBuyMaxLine1 < fLongBuyMaxLine2 - 30 And fLongBuyMaxLine3 < fLongBuyMaxLine2 - 30)
            ' For a short, both latest lows must stay above −Inner Threshold; for a long, both
            ' latest highs must stay below +Inner Threshold. The third-latest pivot must also lie
            ' after nStartPlotRec, so neither the seeded pivot nor the initial zeros can satisfy
            ' it.
            bShortRule2 = ((fShortBuyMinLine1 > -fInnerThreshold) And (fShortBuyMinLine2 > -fInnerThreshold) And (nPivotRecL3 > nStartPlotRec))
            bBuyRule2 = ((fLongBuyMaxLine1 < fInnerThreshold) And (fLongBuyMaxLine2 < fInnerThreshold) And (nPivotRecH3 > nStartPlotRec))

            'buying or selling activity carries on
            bBuyRule3 = bBuyRule1 And bBuyRule2 And (afIndicator(nRec) > fLongBuyCurrentLineHeightPoint) And (afIndicator(nRec - 1) < fLongBuyCurrentLineHeightPoint)
            ' A long needs the CCI to cross upward through the highs line between the previous bar
            ' and this one, and a short needs it to cross downward through the lows line. Both
            ' read pivots confirmed before this bar, since pivot tracking runs after these tests.
            bShortRule3 = bShortRule1 And bShortRule2 And (afIndicator(nRec) < fShortBuyCurrentLineHeightPoint) And (afIndicator(nRec - 1) > fShortBuyCurrentLineHeightPoint)
            ' Long is tested before short, so a bar meeting both gets only the long signal.
            If bBuyRule3 And nPivotVal = 1 Then
                bEraseLongBuyMaxLine1 = False
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
                If bPlot Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nRec, afIndicator(nRec) - 20, enuPCDChartZone.enuChartZoneSystemPlot)
                    ' In an upswing the zigzag runs from the current bar back through L1, H1, L2,
                    ' H2, L3 and H3 in the long colour. It is followed by the highs trendline from
                    ' H2 to its value at nRec, in colour 0.
                    oPlot.PlotFullLine(nPivotRecL1, fShortBuyMinLine1, nRec, afIndicator(nRec), anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH1, fLongBuyMaxLine1, nPivotRecL1, fShortBuyMinLine1, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL2, fShortBuyMinLine2, nPivotRecH1, fLongBuyMaxLine1, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH2, fLongBuyMaxLine2, nPivotRecL2, fShortBuyMinLine2, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL3, fShortBuyMinLine3, nPivotRecH2, fLongBuyMaxLine2, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH3, fLongBuyMaxLine3, nPivotRecL3, fShortBuyMinLine3, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH2, fLongBuyMaxLine2, nRec, fLongBuyCurrentLineHeightPoint, anColor(0), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                End If
            ElseIf bBuyRule3 And nPivotVal = -1 Then
                bEraseLongBuyMaxLine1 = False
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
                If bPlot Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nRec, afIndicator(nRec) - 20, enuPCDChartZone.enuChartZoneSystemPlot)
                    ' In a downswing the zigzag starts from the forming trough at nEndPlotRec
                    ' instead, then walks back through H1, L1, H2, L2 and H3.
                    oPlot.PlotFullLine(nEndPlotRec, fCurrentPivot, nRec, afIndicator(nRec), anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH1, fLongBuyMaxLine1, nEndPlotRec, fCurrentPivot, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL1, fShortBuyMinLine1, nPivotRecH1, fLongBuyMaxLine1, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH2, fLongBuyMaxLine2, nPivotRecL1, fShortBuyMinLine1, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL2, fShortBuyMinLine2, nPivotRecH2, fLongBuyMaxLine2, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH3, fLongBuyMaxLine3, nPivotRecL2, fShortBuyMinLine2, anColor(1), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH2, fLongBuyMaxLine2, nRec, fLongBuyCurrentLineHeightPoint, anColor(0), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                End If
            ElseIf bShortRule3 And nPivotVal = -1 Then
                bEraseShortBuyMinLine1 = False
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
                If bPlot Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nRec, afIndicator(nRec) + 20, enuPCDChartZone.enuChartZoneSystemPlot)
                    ' The short drawings mirror the long ones in the short colour, ending with the
                    ' lows trendline from L2 in colour 0.
                    oPlot.PlotFullLine(nPivotRecH1, fLongBuyMaxLine1, nRec, afIndicator(nRec), anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL1, fShortBuyMinLine1, nPivotRecH1, fLongBuyMaxLine1, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH2, fLongBuyMaxLine2, nPivotRecL1, fShortBuyMinLine1, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL2, fShortBuyMinLine2, nPivotRecH2, fLongBuyMaxLine2, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH3, fLongBuyMaxLine3, nPivotRecL2, fShortBuyMinLine2, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL3, fShortBuyMinLine3, nPivotRecH3, fLongBuyMaxLine3, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL2, fShortBuyMinLine2, nRec, fShortBuyCurrentLineHeightPoint, anColor(0), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                End If
            ElseIf bShortRule3 And nPivotVal = 1 Then
                bEraseShortBuyMinLine1 = False
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
                If bPlot Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nRec, afIndicator(nRec) + 20, enuPCDChartZone.enuChartZoneSystemPlot)
                    oPlot.PlotFullLine(nEndPlotRec, fCurrentPivot, nRec, afIndicator(nRec), anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL1, fShortBuyMinLine1, nEndPlotRec, fCurrentPivot, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH1, fLongBuyMaxLine1, nPivotRecL1, fShortBuyMinLine1, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL2, fShortBuyMinLine2, nPivotRecH1, fLongBuyMaxLine1, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecH2, fLongBuyMaxLine2, nPivotRecL2, fShortBuyMinLine2, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL3, fShortBuyMinLine3, nPivotRecH2, fLongBuyMaxLine2, anColor(2), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                    oPlot.PlotFullLine(nPivotRecL2, fShortBuyMinLine2, nRec, fShortBuyCurrentLineHeightPoint, anColor(0), enuLineStyle.enuLineStyleSolid, anWidth(1), afLowPlotData, afHighPlotData)
                End If
            End If

            'track the current pivot and shift the ghost lines when the CCI turns
            If nPivotVal > 0 Then
                ' In an upswing a new high extends the forming peak, and a drop of more than Pivot
                ' Sense below it confirms that peak. With Pivot Sense 30 and a peak of 120 at bar
                ' 60, a CCI of 85 at bar 63 moves 120 and bar 60 into Max1 and H1, shifts the
                ' older highs down one slot, and starts a downswing at 85, bar 63.
                If afIndicator(nRec) > fCurrentPivot Then
                    fCurrentPivot = afIndicator(nRec)
                    nEndPlotRec = nRec
                    bEraseShortBuyMinLine1 = True
                ElseIf (afIndicator(nRec) < fCurrentPivot - nPivotSense) Then
                    fLongBuyMaxLine3 = fLongBuyMaxLine2
                    fLongBuyMaxLine2 = fLongBuyMaxLine1
                    fLongBuyMaxLine1 = fCurrentPivot
                    nPivotRecH3 = nPivotRecH2
                    nPivotRecH2 = nPivotRecH1
                    nPivotRecH1 = nEndPlotRec
                    nPivotVal = -1
                    fCurrentPivot = afIndicator(nRec)
                    nEndPlotRec = nRec
                End If
            ElseIf (nPivotVal < 0) Then
                ' The downswing mirrors this: lower values extend the trough, and a rise of more
                ' than Pivot Sense confirms it into the lows history.
                If (afIndicator(nRec) < fCurrentPivot) Then
                    fCurrentPivot = afIndicator(nRec)
                    nEndPlotRec = nRec
                    bEraseLongBuyMaxLine1 = True
                ElseIf (afIndicator(nRec) > fCurrentPivot + nPivotSense) Then
                    fShortBuyMinLine3 = fShortBuyMinLine2
                    fShortBuyMinLine2 = fShortBuyMinLine1
                    fShortBuyMinLine1 = fCurrentPivot
                    nPivotRecL3 = nPivotRecL2
                    nPivotRecL2 = nPivotRecL1
                    nPivotRecL1 = nEndPlotRec
                    nPivotVal = 1
                    fCurrentPivot = afIndicator(nRec)
                    nEndPlotRec = nRec
                End If
            End If
        Next

        'Plot if required
        If bPlot Then

            'Max all values >300 to 300
            For nRec = nStartRec To nEndRec
                ' Clipping to ±300 happens after the signal loop, so the signals used the raw CCI
                ' and only the plotted values are bounded.
                If (afIndicator(nRec) > 300) Then
                    afIndicator(nRec) = 300
                End If
                If (afIndicator(nRec) < -300) Then
                    afIndicator(nRec) = -300
                End If
            Next

            'Set the limits of the plot, plot signals and indicators
            oPlot.PlotFullScaleAuto(afLowPlotData, afHighPlotData)
            oPlot.PlotFullSignals(oSignals, afLowPlotData, afHighPlotData)
            ' The CCI is handed over with nStartPlotRec as its first record, using the first
            ' display slot's colour, style and width.
            oPlot.PlotFullIndicator(nStartPlotRec, nEndRec, afIndicator, anColor(0), anStyle(0), anWidth(0), afLowPlotData, afHighPlotData)
        End If
    End Sub
End Class
