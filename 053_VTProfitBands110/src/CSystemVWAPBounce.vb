' Generates long and short entry signals when price pulls back to a VWAP line or one of its three
' deviation bands and then closes beyond a trigger line, and draws those bands. CreateSignals and
' CreatePlot both get the VWAP and six band series from CVWAPBandsIndicator.indVWAPBands, then
' pass each selected line to RunSystemSignals once per direction. RunSystemSignals splits a line
' into runs of equal value and hands each run to TestVWAPLevel. TestVWAPLevel finds crossing bars
' and filters them through IsValidPenetration, IsValidAnchor and IsPriceAcrossTrigger, returning
' parallel event arrays whose signal records become plotted signals.
Imports ZenveLor

Public Class CSystemVWAPBounce
    Inherits CSystemBase

    ''' <summary>
    ''' Registers the system's names and description, its fourteen user parameters with defaults,
    ''' and the seven plotted lines whose order fixes the colour and style index of each band.
    ''' </summary>
    Public Sub New()
        InitializeDescription("VWAP Bounce", "VWAPBounce", "Long when the price dips to the VWAP or a lower band and bounces past the trigger; short when it rallies to the VWAP or an upper band and turns down.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' The position of each name is the mafParamValue index used elsewhere: 0 Boundary, 1
        ' Boundary Periods, 2 Band, 3 Method, 4 Deviation Periods, 5 Anchor Size, 6 Anchor
        ' Lookback, 7 ARM Level, 8 Cushion Size, 9 Trigger Distance, 10 Trigger Time, 11 ATR
        ' Periods, 12 Deviation Factor, 13 Plot Bands.
        InitializeParameters(14, New String() {"Boundary", "Boundary Periods", "Band", "Method", "Deviation Periods", "Anchor Size (ATRs)", "Anchor Lookback", "ARM Level (ATRs)", "Cushion Size (ATRs)", "Trigger Distance (ATRs)", "Trigger Time", "ATR Periods", "Deviation Factor", "Plot Bands"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, 1, 0, 1, 20, 1.5, 5, 0.5, 1, 0.5, 5, 14, 1, 1})
        ' Indexes 0 to 2 are the lower bands, 3 is the VWAP and 4 to 6 are the upper bands; the
        ' manLineColor, manLineStyle and manLineWidth lookups in CreatePlot rely on this order.
        InitializeDisplaySettings(7, New String() {"Lower Band 1", "Lower Band 2", "Lower Band 3", "VWAP", "Upper Band 1", "Upper Band 2", "Upper Band 3"})
    End Sub


    ''' <summary>
    ''' Returns the larger of Deviation Periods and ATR Periods, so with the defaults of 20 and 14
    ''' the warmup is 20 bars; if an error is logged, the function returns 0.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const LOG_METHOD As String = ""
        Const LOG_PARMS As String = ""

        Dim strNativeExceptionInfoStack As String = String.Empty

        Try
            '====================================================================================================
            'Return the warmup period required by this system
            '====================================================================================================
            WarmupPeriod = System.Math.Max(CInt(mafParamValue(4)), CInt(mafParamValue(11)))
            '====================================================================================================
        Catch oNativeException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfoStack)
            ' The filter fills strNativeExceptionInfoStack before this runs, so the logged text
            ' has both the managed and the native stack; when the filter returns False the
            ' exception is not caught here and keeps propagating.
            modOTError.LogError(oNativeException, Err.Number, Err.Description, oNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeExceptionInfoStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the bands only for the requested record range and adds signals with no plot object,
    ''' for the lines chosen by the Band parameter.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)

        Const LOG_METHOD As String = ""
        Const LOG_PARMS As String = ""

        Dim strNativeExceptionInfoStack As String = String.Empty

        Try

            Dim afVWAP() As Single = Nothing
            ' Each array holds four slots, but only slots 0 to 2 are filled: slot 0 is the band
            ' nearest the VWAP and slot 2 the farthest, since the call passes the upper bands in
            ' reverse order.
            Dim afUpperCenter(3)() As Single
            Dim afLowerCenter(3)() As Single

            Dim nLines As Integer
            Dim i As Integer

            Dim anVATRBox() As Integer = Nothing

            ' Boundary is shifted up by one before the cast to enuPeriodicity, so its default of 1
            ' becomes periodicity value 2; if the indicator reports failure, no signals are
            ' produced.
            If (Not CVWAPBandsIndicator.indVWAPBands(oDP, oIndicators, nStartRec, nEndRec - nStartRec + 1, CType(CInt(mafParamValue(0) + 1), enuPeriodicity), CInt(mafParamValue(1)), CInt(mafParamValue(3)), CInt(mafParamValue(4)), mafParamValue(12), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, afUpperCenter(2), afUpperCenter(1), afUpperCenter(0), afVWAP, afLowerCenter(0), afLowerCenter(1), afLowerCenter(2), anVATRBox)) Then Return

            ' Band 0 tests only the VWAP, 1 to 3 test one band pair, and 4 tests the VWAP and all
            ' three pairs.
            nLines = CInt(mafParamValue(2))
            ' When the VWAP itself is the level, the same series is both the filter line and the
            ' level tested, for longs and for shorts.
            If nLines = 4 OrElse nLines = 0 Then 'All lines
                RunSystemSignals(True, afVWAP, afVWAP, oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afVWAP, oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3), False, mafParamValue(7), False)
            End If
            ' Longs are tested at the lower bands and shorts at the upper bands, so each direction
            ' looks for a bounce from the side of the VWAP it trades toward.
            If (nLines = 4) Then
                For i = 0 To 2
                    RunSystemSignals(True, afVWAP, afLowerCenter(i), oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(i), False, mafParamValue(7), False)
                    RunSystemSignals(False, afVWAP, afUpperCenter(i), oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3 + i), False, mafParamValue(7), False)
                Next
            ElseIf (nLines > 0) Then
                ' With Band 2, for example, lower band index 1 and upper band index 1 are tested.
                RunSystemSignals(True, afVWAP, afLowerCenter(nLines - 1), oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(nLines), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afUpperCenter(nLines - 1), oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3 + nLines), False, mafParamValue(7), False)
            End If

        Catch oNativeException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfoStack)
            modOTError.LogError(oNativeException, Err.Number, Err.Description, oNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeExceptionInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the bands over every record, draws them if Plot Bands is nonzero, then reruns the
    ''' same band selection with plotting enabled.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Const LOG_METHOD As String = ""
        Const LOG_PARMS As String = ""

        Dim strNativeExceptionInfoStack As String = String.Empty
        Dim afUpperCenter()() As Single, afLowerCenter()() As Single
        Dim afVWAP() As Single
        Dim anVATRBox() As Integer = Nothing

        Try

            afVWAP = Nothing
            ReDim afUpperCenter(3)
            ReDim afLowerCenter(3)

            Dim i As Integer
            Dim nLines As Integer

            Dim enuPeriodicity As enuPeriodicity
            ' Kept in a local because the same periodicity also tells PlotBand how the band series
            ' was built.
            enuPeriodicity = CType(CInt(mafParamValue(0) + 1), enuPeriodicity)

            ' On failure, nothing is drawn and no signals are added.
            If (Not CVWAPBandsIndicator.indVWAPBands(oDP, oIndicators, 0, oDP.NumRec, enuPeriodicity, CInt(mafParamValue(1)), CInt(mafParamValue(3)), CInt(mafParamValue(4)), mafParamValue(12), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, afUpperCenter(2), afUpperCenter(1), afUpperCenter(0), afVWAP, afLowerCenter(0), afLowerCenter(1), afLowerCenter(2), anVATRBox)) Then Return

            'DO NOT PLOT ANYTHING
            If mafParamValue(13) <> 0 Then

                'Plot The bands
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, enuPeriodicity, oDP.NumRec, afVWAP, anVATRBox, manLineColor(3), manLineStyle(3), manLineWidth(3))
                ' Upper band i uses display slot 4 + i and lower band i uses slot i, matching the
                ' names registered in the constructor.
                For i = 0 To 2
                    CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, enuPeriodicity, oDP.NumRec, afUpperCenter(i), anVATRBox, manLineColor(4 + i), manLineStyle(4 + i), manLineWidth(4 + i))
                    CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, enuPeriodicity, oDP.NumRec, afLowerCenter(i), anVATRBox, manLineColor(i), manLineStyle(i), manLineWidth(i))
                Next

            End If

            ' Uses the same Band rule as CreateSignals: 0 tests the VWAP, 1 to 3 test one band
            ' pair, and 4 tests the VWAP and all three pairs.
            nLines = CInt(mafParamValue(2))
            If nLines = 4 OrElse nLines = 0 Then 'All lines
                RunSystemSignals(True, afVWAP, afVWAP, oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afVWAP, oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3), False, mafParamValue(7), False)
            End If
            If (nLines = 4) Then
                For i = 0 To 2
                    RunSystemSignals(True, afVWAP, afLowerCenter(i), oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(i), False, mafParamValue(7), False)
                    RunSystemSignals(False, afVWAP, afUpperCenter(i), oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(4 + i), False, mafParamValue(7), False)
                Next
            ElseIf (nLines <> 0) Then
                RunSystemSignals(True, afVWAP, afLowerCenter(nLines - 1), oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3 + nLines), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afUpperCenter(nLines - 1), oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), ArrLineColor(3 - nLines), False, mafParamValue(7), False)
            End If

        Catch oNativeException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfoStack)
            modOTError.LogError(oNativeException, Err.Number, Err.Description, oNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeExceptionInfoStack, False)
        End Try
    End Sub

    'For a long (short) system, a touch through (thru) a value line 
    '(usually a VWAP band), symbolizes a potential bounce.
    'One way to confirm the bounce is to enter trades in the second entry signal found after the touch of the value line.  
    'when the price makes a new higher (or lower) high (or low), after the penetration of the VWAP band. 
    Public Sub RunSystemSignals(ByVal bLong As Boolean, ByVal afVWAP() As Single, ByVal afBandLevel() As Single, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean, ByVal fCushionSize As Single, ByVal fTriggerDistance As Single, ByVal fAnchorSize As Single, ByVal nAnchorLookback As Integer, ByVal nTriggerTime As Integer, ByVal nATRPeriod As Integer, ByVal nLineColor As Integer, ByVal bBreakOutSystem As Boolean, ByVal fARMLevel As Single, ByVal bReversalSystem As Boolean)

        Const LOG_METHOD As String = ""
        Const LOG_PARMS As String = ""

        Dim strNativeExceptionInfoStack As String = String.Empty
        ' TestVWAPLevel writes the last computed ARM value here by reference; only the event
        ' arrays are read afterwards.
        Dim fARMValue As Single

        Try

            'For each New VWAP level encountered, compute the Anchor and Cushion and Check if the close during the Tigger Distance was 
            'across the Trigger.  If so, and something was found, add a signal.
            Dim nARMRec() As Integer = Nothing
            Dim nSignalRec() As Integer = Nothing
            Dim afTrigger() As Single = Nothing
            Dim afCushionValue() As Single = Nothing

            Dim nCurVal As Single
            Dim nLoopSwitch As Integer

            Dim nBand As Integer
            Dim nCurBand As Integer
            Dim nExitRec As Integer

            ' Bar 0 seeds the current level; the loop below starts at bar 1 and looks for the bar
            ' where the level changes value.
            nCurVal = afBandLevel(0)
            nCurBand = 0
            For nBand = 1 To afBandLevel.Length - 1

                ' CInt(Nothing) is 0, so a zero level counts as not yet set and the first nonzero
                ' value starts the run.
                If nCurVal = CInt(Nothing) Then
                    nCurVal = afBandLevel(nBand)
                    nCurBand = nBand
                Else
                    'if we are looking for a long, and the price is still below VWAP, then go to the next bar.
                    If bLong AndAlso oDP.High(nBand) < afVWAP(nBand) Then
                        ' A long needs the bar's high to reach the VWAP. Bars that stay wholly
                        ' below it are skipped before the change test, so a level change on such a
                        ' bar is only seen at the next bar that qualifies.
                        Continue For
                    End If

                    'if we are looking for a short, and the price is still above VWAP, then go to the next bar.
                    If Not bLong AndAlso oDP.Low(nBand) > afVWAP(nBand) Then
                        ' The mirror rule for shorts: the bar's low must reach down to the VWAP.
                        Continue For
                    End If

                    'if we have started moving through a new Band (changed band levels), then we should test the current
                    'band level to see if it testifies to a bounce.
                    If nCurVal <> afBandLevel(nBand) Then
                        ' The run that just ended covers nCurBand through the bar before this one,
                        ' including any skipped bars. For example, a level that holds from bar 10
                        ' and first differs at bar 18 is tested over bars 10 to 17 at its old
                        ' value.
                        nExitRec = nBand - 1
                        'test for a bounce, using the old levels.  We are trying to see if anchor and cushion 
                        'haven't been penetrated before the price hit the trigger.
                        If TestVWAPLevel(bLong, nCurVal, oDP, fCushionSize, fTriggerDistance, fAnchorSize, nAnchorLookback, nTriggerTime, nATRPeriod, bBreakOutSystem, fARMLevel, nCurBand, nExitRec, nARMRec, nSignalRec, afTrigger, afCushionValue, fARMValue, bReversalSystem) Then
                            'We found something.  
                            For nLoopSwitch = 0 To nARMRec.Length - 1
                                ' Each event's signal record gives both the bar of the signal and
                                ' the close used as its price; the ARM records only set the loop
                                ' count.
                                If bLong Then
                                    'Add the Buy Signal
                                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nSignalRec(nLoopSwitch), oDP.Close(nSignalRec(nLoopSwitch)), enuPCDChartZone.enuChartZonePricePlot)
                                Else
                                    'Add the Short Signal
                                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nSignalRec(nLoopSwitch), oDP.Close(nSignalRec(nLoopSwitch)), enuPCDChartZone.enuChartZonePricePlot)
                                End If
                            Next
                        End If
                        'Save off the current levels
                        nCurVal = afBandLevel(nBand)
                        ' The new run starts at this bar and its value is the level for the next
                        ' test.
                        nCurBand = nBand
                    End If
                End If
            Next

            ' The last run has no following change to close it, so it is tested through the final
            ' bar.
            nExitRec = afBandLevel.Length - 1

            'If the close proceeds past the end of the ARM level, make sure we test this bounce as well.
            If TestVWAPLevel(bLong, nCurVal, oDP, fCushionSize, fTriggerDistance, fAnchorSize, nAnchorLookback, nTriggerTime, nATRPeriod, bBreakOutSystem, fARMLevel, nCurBand, nExitRec, nARMRec, nSignalRec, afTrigger, afCushionValue, fARMValue, bReversalSystem) Then
                'We found something.  
                For nLoopSwitch = 0 To nARMRec.Length - 1
                    If bLong Then
                        'Add the Buy Signal
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nSignalRec(nLoopSwitch), oDP.Close(nSignalRec(nLoopSwitch)), enuPCDChartZone.enuChartZonePricePlot)
                    Else
                        'Add the Short Signal
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nSignalRec(nLoopSwitch), oDP.Close(nSignalRec(nLoopSwitch)), enuPCDChartZone.enuChartZonePricePlot)
                    End If
                Next
            End If

        Catch oNativeException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfoStack)
            modOTError.LogError(oNativeException, Err.Number, Err.Description, oNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeExceptionInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scans nStartRec to nEndRec for bars where price crosses the ARM value, an offset from
    ''' fVWAPLevel in ATR units. Each crossing that passes the penetration, anchor and trigger
    ''' checks adds one event, and the four output arrays stay parallel by event index. Returns
    ''' False when there is no event.
    ''' </summary>
    Friend Function TestVWAPLevel(ByVal bLong As Boolean, ByVal fVWAPLevel As Single, ByVal oDP As CNSDPBase, ByVal fCushionSize As Single, ByVal fTriggerDistance As Single, ByVal fAnchorSize As Single, ByVal nAnchorLookback As Integer, ByVal nTriggerTime As Integer, ByVal nATRPeriod As Integer, ByVal bBreakOutSystem As Boolean, ByVal fARMLevel As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anARMRec() As Integer, ByRef anSignalRec() As Integer, ByRef afTrigger() As Single, ByRef afCushionValue() As Single, ByRef fARMValue As Single, ByVal bReversalSystem As Boolean) As Boolean

        'ROOM FOR 10 EVENTS; THE ARRAYS GROW WHEN FULL
        ReDim anARMRec(0 To 10)
        ' ReDim 0 To 10 gives 11 slots in each array.
        ReDim anSignalRec(0 To 10)
        ReDim afTrigger(0 To 10)
        ReDim afCushionValue(0 To 10)

        Dim nCurRec As Integer
        Dim nEventCount As Integer
        Dim fAnchor As Single
        Dim fCushion As Single
        Dim fLine As Single
        Dim fATR As Single
        Dim fSignalATR As Single
        Dim nSignalRec As Integer

        Dim bFound As Boolean
        ' The ATR at the first bar of the run sets the ARM value for the whole scan; the cushion,
        ' trigger and anchor below use the ATR at the crossing bar.
        fATR = oDP.ATREx(nStartRec, nATRPeriod)
        For nCurRec = nStartRec To nEndRec
            If bLong Then
                ' Without breakout, a long's ARM value sits above the level. With level 100, ARM
                ' Level 0.5 and ATR 2 it is 101, and a bar whose low is 100.8 after a prior low of
                ' 101.3 counts as found.
                fARMValue = fVWAPLevel + fARMLevel * fATR * CInt(IIf(bBreakOutSystem, -1, 1))

                If bBreakOutSystem Then
                    bFound = (nCurRec > 0 AndAlso oDP.High(nCurRec) - fARMValue > 0 AndAlso
                        oDP.High(nCurRec - 1) <= fARMValue) 'BreakOut System

                Else
                    ' Both rules look at the prior bar, so bar 0 can never be a crossing.
                    bFound = (nCurRec > 0 AndAlso oDP.Low(nCurRec) - fARMValue < 0 AndAlso
                        oDP.Low(nCurRec - 1) >= fARMValue) 'Reversal System
                End If

            Else

                ' For shorts the signs flip: without breakout the ARM value sits below the level
                ' and a found bar's high rises through it from at or below.
                fARMValue = fVWAPLevel - fARMLevel * fATR * CInt(IIf(bBreakOutSystem, -1, 1))

                If bBreakOutSystem Then
                    bFound = (nCurRec > 0 AndAlso oDP.Low(nCurRec) - fARMValue < 0 AndAlso
                        oDP.Low(nCurRec - 1) >= fARMValue)  'BreakOut System
                Else
                    bFound = (nCurRec > 0 AndAlso oDP.High(nCurRec) - fARMValue > 0 AndAlso
                        oDP.High(nCurRec - 1) <= fARMValue)  'Reversal System
                End If

            End If

            If bFound Then

                'No rule needed for Anchor lookback, but maybe include this only for Reversal (non-breakout) setups
                If IsValidPenetration(bLong, oDP, 0, nCurRec, nAnchorLookback, fARMValue, bReversalSystem) Then

                    ' The calls in this class pass False for both bReversalSystem and
                    ' bBreakOutSystem, so the penetration check passes and the non-breakout
                    ' branches run.
                    fSignalATR = oDP.ATREx(nCurRec, nATRPeriod)

                    ' The cushion sits on the far side of the level and the trigger line on the
                    ' near side. With level 100, ATR 2, Cushion Size 1 and Trigger Distance 0.5, a
                    ' long gets a cushion of 98 and a trigger of 101.
                    fCushion = fVWAPLevel - fCushionSize * fSignalATR * CInt(IIf(bLong, 1, -1))
                    fLine = fVWAPLevel + fTriggerDistance * fSignalATR * CInt(IIf(bLong, 1, -1))
                    ' Without breakout the anchor lies on the same side as the trigger; with
                    ' Anchor Size 1.5 and the numbers above, a long's anchor is 103.
                    fAnchor = fVWAPLevel + fAnchorSize * fSignalATR * CInt(IIf(bLong, 1, -1)) * CInt(IIf(bBreakOutSystem, -1, 1))

                    'If something was found then add a signal.
                    If IsValidAnchor(bLong, fAnchor, oDP, nAnchorLookback, 0, nCurRec, bBreakOutSystem) Then
                        ' nSignalRec receives the bar of the first close past the trigger, which
                        ' can be the crossing bar itself.
                        If IsPriceAcrossTrigger(bLong, fLine, oDP, fCushion, nTriggerTime, nCurRec, nEndRec, bBreakOutSystem, nSignalRec) Then
                            anSignalRec(nEventCount) = nSignalRec
                            anARMRec(nEventCount) = nCurRec
                            afTrigger(nEventCount) = fLine
                            afCushionValue(nEventCount) = fCushion
                            nEventCount += 1
                            ' Whenever the arrays are full they grow to roughly twice their size.
                            If nEventCount = anARMRec.Length Then
                                ' With 11 slots, the twelfth slot is needed once the count reaches
                                ' 11, so each array grows to 23 slots and the write index never
                                ' runs past the end.
                                ReDim Preserve anARMRec(0 To 2 * nEventCount)
                                ReDim Preserve anSignalRec(0 To 2 * nEventCount)
                                ReDim Preserve afTrigger(0 To 2 * nEventCount)
                                ReDim Preserve afCushionValue(0 To 2 * nEventCount)
                            End If
                            ' The scan resumes after the signal bar once Next adds one, so the
                            ' bars that confirmed one event cannot start another.
                            nCurRec = nSignalRec
                        End If
                    End If
                End If
            End If
        Next
        'If we got at least one, then keep these arrays
        If nEventCount = 0 Then
            ' The ByRef arrays then keep their 11 zero-filled slots; callers only read them when
            ' the result is True.
            Return False
        End If

        ' The arrays are trimmed to exactly the number of events found.
        If nEventCount < anARMRec.Length Then
            ' The trimmed length equals the event count, which the callers use as their loop
            ' bound.
            ReDim Preserve anARMRec(0 To nEventCount - 1)
            ReDim Preserve anSignalRec(0 To nEventCount - 1)
            ReDim Preserve afTrigger(0 To nEventCount - 1)
            ReDim Preserve afCushionValue(0 To nEventCount - 1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' For reversal setups, the crossing must be the first time in the lookback window that price
    ''' got past the ARM value. Any earlier bar in the window already beyond it fails the check.
    ''' </summary>
    Private Function IsValidPenetration(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nCurRec As Integer, ByVal nLookBack As Integer, ByVal fARMValue As Single, ByVal bReversalSystem As Boolean) As Boolean

        If Not bReversalSystem Then Return True
        ' The window starts at nCurRec minus the lookback but never before nStartRec; with
        ' lookback 5 and nCurRec 12, bars 7 to 11 are checked.
        If (nCurRec - nLookBack) > nStartRec Then
            nStartRec = nCurRec - nLookBack
        End If

        Dim nLoopSwitch As Integer

        If bLong Then
            For nLoopSwitch = nStartRec To nCurRec - 1
                ' A long fails if an earlier low was already below the ARM value; a short fails if
                ' an earlier high was already above it.
                If oDP.Low(nLoopSwitch) - fARMValue < 0 Then
                    Return False
                End If
            Next
        Else
            For nLoopSwitch = nStartRec To nCurRec - 1
                If oDP.High(nLoopSwitch) - fARMValue > 0 Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks that price came from the anchor's side before the crossing, using the extreme of the
    ''' bars in the lookback window before nCurRec. The crossing bar itself is left out.
    ''' </summary>
    Friend Function IsValidAnchor(ByVal bLong As Boolean, ByVal fAnchor As Single, ByVal oDP As CNSDPBase, ByVal nAnchorLookback As Integer, ByVal nStartRec As Integer, ByVal nCurRec As Integer, ByVal bBreakOutSystem As Boolean) As Boolean

        ' The window is nCurRec minus the lookback through nCurRec - 1, clamped at nStartRec.
        ' TestVWAPLevel passes 0 as the start and a crossing bar of at least 1, so the window
        ' always holds at least one bar.
        If (nCurRec - nAnchorLookback) > nStartRec Then
            nStartRec = nCurRec - nAnchorLookback
        End If

        Dim nLoopSwitch As Integer
        Dim fVal As Single

        ' Breakout longs take the lowest low, which must be at or below the anchor; breakout
        ' shorts take the highest high, which must be at or above it.
        If bBreakOutSystem Then
            If bLong Then
                fVal = Single.MaxValue
            End If
            For nLoopSwitch = nStartRec To nCurRec - 1
                If bLong Then
                    If fVal > oDP.Low(nLoopSwitch) Then
                        fVal = oDP.Low(nLoopSwitch)
                    End If
                Else
                    If fVal < oDP.High(nLoopSwitch) Then
                        fVal = oDP.High(nLoopSwitch)
                    End If
                End If
            Next

            If Not bLong Then
                Return fVal >= fAnchor
            Else
                Return fVal <= fAnchor
            End If
        Else
            ' Without breakout, a short takes the lowest low, starting from Single.MaxValue, and a
            ' long takes the highest high, starting from 0.
            If Not bLong Then
                fVal = Single.MaxValue
            End If
            For nLoopSwitch = nStartRec To nCurRec - 1
                If Not bLong Then
                    If fVal > oDP.Low(nLoopSwitch) Then
                        fVal = oDP.Low(nLoopSwitch)
                    End If
                Else
                    If fVal < oDP.High(nLoopSwitch) Then
                        fVal = oDP.High(nLoopSwitch)
                    End If
                End If
            Next
            ' For a long with anchor 103, some high in the window must have reached 103 or more,
            ' so price fell to the level from above.
            If bLong Then
                Return fVal >= fAnchor
            Else
                Return fVal <= fAnchor
            End If
        End If

    End Function

    ''' <summary>
    ''' Looks for the first close beyond the trigger, starting at the crossing bar and within
    ''' nTriggerTime bars after it. The search stops early if a whole bar moves past the cushion.
    ''' </summary>
    Friend Function IsPriceAcrossTrigger(ByVal bLong As Boolean, ByVal fTrigger As Single, ByVal oDP As CNSDPBase, ByVal fcushionValue As Single, ByVal nTriggerTime As Integer, ByVal nCurRec As Integer, ByVal nEndRec As Integer, ByVal bBreakOutSystem As Boolean, ByRef nSignalRec As Integer) As Boolean
        'ONLY SIGNAL IF THE CLOSE IS ON THE CORRECT SIDE OF THE TRIGGER LINE
        If (nCurRec + nTriggerTime) < nEndRec Then
            ' The window is limited to the end of the run. With a crossing at bar 12, Trigger Time
            ' 5 and a run ending at 40, bars 12 to 17 are searched.
            nEndRec = nCurRec + nTriggerTime
        End If

        Dim nLoopSwitch As Integer

        ' The cushion test comes before the trigger test on each bar, so a bar lying wholly beyond
        ' the cushion ends the search even if its close would qualify.
        For nLoopSwitch = nCurRec To nEndRec
            If bLong Then
                ' For a long, only a bar whose high is below the cushion ends the search; a bar
                ' that dips into the cushion but has its high above it does not.
                If oDP.High(nLoopSwitch) < fcushionValue Then
                    Exit For
                End If
                ' A strict comparison is used, so a close exactly on the trigger does not signal.
                If oDP.Close(nLoopSwitch) > fTrigger Then
                    nSignalRec = nLoopSwitch
                    Return True
                End If
            Else
                If oDP.Low(nLoopSwitch) > fcushionValue Then
                    Exit For
                End If
                If oDP.Close(nLoopSwitch) < fTrigger Then
                    nSignalRec = nLoopSwitch
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Keeps up to nNumLevels horizontal two-point lines in parallel arrays that the caller owns
    ''' and passes in each time. nLineIndex counts the filled slots and must start at 0 so the
    ''' arrays are allocated.
    ''' </summary>
    Public Sub AddPlotLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fValue As Single, ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef anLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short, ByRef nLineIndex As Integer, ByVal nLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal nNumLevels As Integer)

        Const LOG_METHOD As String = ""
        Const LOG_PARMS As String = ""

        Dim strNativeExceptionInfoStack As String = String.Empty

        Try

            ' Only the first call allocates; later calls keep the caller's arrays and their
            ' contents.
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

            Dim i As Integer, j As Integer

            ' Once nLineIndex reaches nNumLevels, X, Y, colour, style and width of every slot move
            ' down one place and the new line goes in the last slot. The other arrays are written
            ' at slot j alone.
            If nLineIndex >= nNumLevels Then
                ' With nNumLevels 3, the first three calls fill slots 0, 1 and 2. A fourth call
                ' moves slots 1 and 2 down to 0 and 1 and writes the new line into slot 2, so the
                ' oldest line drops out.
                j = nNumLevels - 1
                For i = 1 To j
                    afX(i - 1, 0) = afX(i, 0)
                    afX(i - 1, 1) = afX(i, 1)
                    afY(i - 1, 0) = afY(i, 0)
                    afY(i - 1, 1) = afY(i, 1)
                    If anLineColor IsNot Nothing Then anLineColor(i - 1) = anLineColor(i)
                    If anLineStyle IsNot Nothing Then anLineStyle(i - 1) = anLineStyle(i)
                    If anLineWidth IsNot Nothing Then anLineWidth(i - 1) = anLineWidth(i)
                Next
            Else
                j = nLineIndex
            End If

            'GUARANTEE J>=0
            If j < 0 Then
                ' j is negative only when nNumLevels is 0 or nLineIndex is negative, and then
                ' nothing is written.
                Exit Sub
            End If
            'Simple line
            afX(j, 0) = nStartRec
            ' X holds the start and end record and Y holds the same value twice, so each entry is
            ' a flat line across that record range.
            afX(j, 1) = nEndRec
            afY(j, 0) = fValue
            afY(j, 1) = fValue
            If anBox IsNot Nothing Then
                ' The box, point count and style index are written only at slot j and are not
                ' moved down by the shift above.
                anBox(j) = 0
            End If
            anNumPoints(j) = 2
            If anStyleIndex IsNot Nothing Then
                anStyleIndex(j) = CShort(j)
            End If
            If anLineColor IsNot Nothing Then
                anLineColor(j) = nLineColor
            End If
            If anLineStyle IsNot Nothing Then
                anLineStyle(j) = nLineStyle
            End If
            If anLineWidth IsNot Nothing Then
                anLineWidth(j) = nLineWidth
            End If
            ' nLineIndex stops at nNumLevels, so once the arrays are full every later call takes
            ' the shift branch.
            If nLineIndex <= nNumLevels - 1 Then 'if nLineIndex = nNumLevels Then, it would not redim and'would start overwriting when it grabs the lines
                nLineIndex = nLineIndex + 1
            End If

        Catch oNativeException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfoStack)
            modOTError.LogError(oNativeException, Err.Number, Err.Description, oNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeExceptionInfoStack, False)
        End Try

    End Sub

End Class
