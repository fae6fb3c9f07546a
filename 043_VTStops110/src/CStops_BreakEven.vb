' Implements a break-even stop. GetStop turns a profit threshold and a stop distance into price
' levels on the profit side of entry, working in points, percent, ATR multiples or pips.
' CalculateExit scans the trade's bars: the stop stays dormant until price reaches the threshold,
' then the first bar that trades through the stop ends the trade. CalculateParam and
' CalculateThreshold run the conversion in reverse, rewriting the Stop or Threshold parameter from
' a given price level. Plot repeats GetStop for every trade in the signal list and collects line
' segments, then draws them all at once. Every method shares mafParamValue, mnUnit and
' mnEntryCalcOption, and applies the same entry-price replacement, which reads the bar before
' entry.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_BreakEven
    Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Break Even Stop", "Break Even", "Once price reaches a profit threshold, holds the stop at a set distance on the profit side of entry.")
        ' Parameter slots are read by index throughout: 0 Threshold, 1 Stop, 2 ATR Period (used
        ' only in the ATR unit), 3 Maximum Bars (0 turns the limit off). With defaults Threshold 2
        ' and Stop 0, GetStop puts the stop at the rounded entry price itself once price has moved
        ' 2 units in favour.
        InitializeParameters(4, New String() {"Threshold", "Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {2, 0, 14, 0})
        InitializeDisplaySettings(2, New String() {"Stop", "Threshold"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, True, INSStops.enuEntryCalcOptions.enuEntry, True)
    End Sub

#If Not VTTSVS = 1 Then
    Public Overrides ReadOnly Property Summary As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Both values are shown as stored. Only the unit word changes with mnUnit, and a
                ' unit not listed here gets no word.
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return "Break Even Stop with a threshold of " & mafParamValue(0).ToString & " points, and a stop of " & mafParamValue(1).ToString & " points."
                    Case enuPriceUnit.enuPriceUnitPercent
                        Return "Break Even Stop with a threshold of " & mafParamValue(0).ToString & " percent, and a stop of " & mafParamValue(1).ToString & " percent."
                    Case enuPriceUnit.enuPriceUnitATR
                        Return "Break Even Stop with a threshold of " & mafParamValue(0).ToString & " ATR, and a stop of " & mafParamValue(1).ToString & " ATR."
                    Case enuPriceUnit.enuPriceUnitPip
                        Return "Break Even Stop with a threshold of " & mafParamValue(0).ToString & " PIPs, and a stop of " & mafParamValue(1).ToString & " PIPs."
                    Case Else
                        Return "Break Even Stop with a threshold of " & mafParamValue(0).ToString & ", and a stop of " & mafParamValue(1).ToString & "."
                End Select
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
#End If
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor As Short(), ByVal anShortAdvisor As Short(), ByRef tExitInfo As INSStops.TypeExitInfo)
        'sample exit only
        'code to define destn of the stop level
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer
        Dim fThreshold As Single
        Dim fStop As Single
        Dim lLastExitRec As Integer
        Dim afHigh As Single()
        Dim afLow As Single()
        Dim afStopHigh As Single()
        Dim afStopLow As Single()
        Try
            ' Every entry calc option except enuEntry reads the bar before entry, so a trade
            ' entering at record 0 is left untouched. Likewise, an ATR unit with no ATR period
            ' leaves tExitInfo exactly as it was passed in.
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            ' When mbActive is set, the stop is live from the entry bar with no threshold to
            ' reach; otherwise the loops below arm it.
            tExitInfo.bActive = mbActive

            'apply time stop if exists
            If mafParamValue(3) > 0 Then
                ' The scan stops at the earlier of entry plus Maximum Bars and the incoming exit
                ' bar; e.g. entry 100, Maximum Bars 5 and exit bar 120 give 105. A fractional
                ' Maximum Bars is rounded by CInt. This only narrows the search: when no bar hits,
                ' nExitBar keeps its incoming value.
                If (lEntryRec + mafParamValue(3)) < tExitInfo.nExitBar Then
                    lLastExitRec = lEntryRec + CInt(mafParamValue(3))
                Else
                    lLastExitRec = tExitInfo.nExitBar
                End If
            Else
                lLastExitRec = tExitInfo.nExitBar
            End If

            ' With bCloseThruStop, only a close beyond the stop counts as a hit; otherwise a high
            ' or low that touches it within the bar does.
            If bCloseThruStop Then
                afStopHigh = oDP.ArrClose
                afStopLow = oDP.ArrClose
            Else
                afStopHigh = oDP.ArrHigh
                afStopLow = oDP.ArrLow
            End If

            ' mbUseClosePrice likewise decides whether the threshold must be reached by the close
            ' or only by the bar's range.
            If mbUseClosePrice Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If
            ' The entry price can be replaced. enuEntry keeps the value passed in, enuOpen takes
            ' the entry bar's open, enuClose the previous bar's close, and enuHighLow the previous
            ' bar's high for longs or low for shorts. The same block is repeated in each method,
            ' so all of them derive levels from the same price.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow

                    If bLong Then
                        fEntryValue = oDP.High(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    End If

            End Select

            ' GetStop returns the stop price and writes the threshold price into
            ' tExitInfo.fThreshold through its ByRef argument. The level never moves afterwards,
            ' so the current and next loss levels are equal.
            tExitInfo.fCurrentLossLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue, tExitInfo.fThreshold)
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            If bLong Then
                ' On each bar the code either tests the stop (once armed) or tests for arming,
                ' never both. The bar that first reaches the threshold therefore cannot also exit.
                ' E.g. long entry 100, threshold 102, stop 100.5: a bar with high 102.3 arms the
                ' stop, and a later bar with low 100.4 exits.
                For i = lEntryRec To lLastExitRec
                    If tExitInfo.bActive Then
                        If afStopLow(i) <= tExitInfo.fCurrentLossLevel Then
                            tExitInfo.nExitBar = i
                            tExitInfo.nSigExit = enuStops.enuStopBreakEven
                            Exit For
                        End If
                    Else
                        If tExitInfo.bActive = False Then
                            tExitInfo.bActive = (afHigh(i) >= tExitInfo.fThreshold)
                            If tExitInfo.bActive Then
                                tExitInfo.nActiveBar = i
                            End If
                        End If
                    End If
                Next i
            Else
                ' This mirrors the long case for shorts: the threshold sits below entry and is
                ' reached by a low, and the stop is hit when a high (or close) rises to it.
                For i = lEntryRec To lLastExitRec
                    If tExitInfo.bActive Then
                        If afStopHigh(i) >= tExitInfo.fCurrentLossLevel Then
                            tExitInfo.nExitBar = i
                            tExitInfo.nSigExit = enuStops.enuStopBreakEven
                            Exit For
                        End If
                    Else
                        If tExitInfo.bActive = False Then
                            tExitInfo.bActive = (afLow(i) <= tExitInfo.fThreshold)
                            If tExitInfo.bActive Then
                                tExitInfo.nActiveBar = i
                            End If
                        End If
                    End If
                Next i
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' This is the inverse of GetStop for the Stop parameter. It turns the given stop price into a
    ''' distance from the entry (after any replacement), positive on the profit side, and stores
    ''' that distance in mafParamValue(1) in the current unit. fStopLevel itself is not assigned.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeInfo As String = String.Empty
        Dim fStopValue As Single
        Dim fATR As Single
        Try
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.High(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    End If
            End Select

            'ATR threshold is determined by the threshold value and the ATR
            'at the start of the trade, for the lifetime of the trade
            If bLong Then
                fStopValue = fStopLevel - fEntryValue
            Else
                fStopValue = fEntryValue - fStopLevel
            End If

            ' Example: long entry 50 and stop level 51 give a distance of 1. That is stored as 2
            ' in the percent unit, or as 1 divided by the ATR of the bar before entry in the ATR
            ' unit.
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then

                fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(2))
                ' Only a positive ATR below 1E+38 is used; otherwise the Stop parameter keeps its
                ' previous value.
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    mafParamValue(1) = fStopValue / fATR
                Else
                    'undefined ATR
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(1) = 100 * fStopValue / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                mafParamValue(1) = fStopValue / oDP.ProfitData.Pip
            Else
                mafParamValue(1) = fStopValue
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same reverse conversion for the Threshold parameter, storing into
    ''' mafParamValue(0). A non-positive price level is rejected before anything else.
    ''' </summary>
    Public Overrides Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeInfo As String = String.Empty
        Dim fThresHoldValue As Single
        Dim fATR As Single
        Try
            If lEntryRec <= 0 Then Exit Sub
            If fStopLevel <= 0 Then Exit Sub
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.High(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    End If
            End Select

            ' IIf evaluates both branches and returns Object, which is converted back to Single on
            ' assignment. Short example: entry 100 and level 97 give 3.
            fThresHoldValue = IIf(bLong, fStopLevel - fEntryValue, fEntryValue - fStopLevel)

            If mnUnit = enuPriceUnit.enuPriceUnitATR Then

                fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(2))
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    mafParamValue(0) = fThresHoldValue / fATR
                Else
                    'undefined ATR
                End If

            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = 100 * fThresHoldValue / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                mafParamValue(0) = fThresHoldValue / oDP.ProfitData.Pip
            Else
                mafParamValue(0) = fThresHoldValue
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Converts Threshold and Stop into price levels. The distances depend on the unit: multiples
    ''' of the ATR on the bar before entry, percent of entry, pips for forex symbols, or raw points.
    ''' The threshold is passed back through fThresHold and the stop is the return value.
    ''' </summary>
    Private Function GetStop(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, bLong As Boolean, lEntryRec As Integer, fEntryValue As Single, ByRef fThresHold As Single) As Single
        Dim fStop As Single
        Dim fATR As Single
        If mnUnit = enuPriceUnit.enuPriceUnitATR Then

            fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(2))
            ' When the ATR is unusable, the distances fall back to 20% and 1% of the entry price;
            ' e.g. entry 50 gives a threshold distance of 10 and a stop distance of 0.5.
            If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                fThresHold = mafParamValue(0) * fATR
                fStop = mafParamValue(1) * fATR
            Else

                'undefined ATR so reduce it
                fThresHold = fEntryValue * 0.2F
                fStop = fEntryValue * 0.01F
            End If

        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fThresHold = fEntryValue * mafParamValue(0) / 100
            fStop = fEntryValue * mafParamValue(1) / 100
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            fThresHold = mafParamValue(0) * oDP.ProfitData.Pip
            fStop = mafParamValue(1) * oDP.ProfitData.Pip
        Else
            fThresHold = mafParamValue(0)
            fStop = mafParamValue(1)
        End If

        ' Distances become levels on the profit side: added for longs, subtracted for shorts, then
        ' rounded with the symbol's tick size. Percent example: short entry 200, Threshold 2 and
        ' Stop 0.5 give a threshold of 196 and a stop of 199.
        fThresHold = RoundLevel(fEntryValue + CSng(IIf(bLong, fThresHold, -fThresHold)), oDP.TickSize)
        fStop = RoundLevel(fEntryValue + CSng(IIf(bLong, fStop, -fStop)), oDP.TickSize)
        Return fStop
    End Function

#If Not VTTSVS = 1 Then
    ''' <summary>
    ''' Walks the signal list and draws each trade's levels: a vertical marker on the entry bar,
    ''' threshold and stop lines up to the bar where the stop arms, and the stop line from there to
    ''' the trade's plotted end. Segments collect in the arrays, with j counting them, and are drawn
    ''' in one call after the loop.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor As Short(), ByVal anShortAdvisor As Short())
        'Simulation Plot Function
        'this function must be capable of plotting all the trades correctly
        'and efficiently ie. needs to extract the calculations out of the for loop used in TradeSimulation
        Dim sNativeInfo As String = String.Empty
        Dim afPriceMinLine()() As Single
        Dim afPriceMaxLine()() As Single
        Dim afStartBarLine() As Integer
        Dim afEndBarLine() As Short
        Dim fStopLevel As Single
        Dim fPriceMax As Single
        Dim fPriceMin As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim bLong As Boolean
        Dim bIsTradeActive As Boolean
        Dim fEntryValue As Single
        Dim nEntryRec As Integer, nStartRec As Integer, nExitRec As Integer, nNextEntryRec As Integer, nNextExitRec As Integer, nNextBarNum As Integer
        Dim i As Integer
        Dim j As Integer
        Dim fThreshold As Single
        Dim fStop As Single
        Dim nEndPlot As Integer
        Dim nExitBar As Integer

        Try
            'Simulation Plot Function
            'this function must be capable of plotting all the trades correctly
            'and efficiently ie. needs to extract the calculations out of the for loop used in TradeSimulation
            If oDP.NumRec <= 0 Then Exit Sub
            ' As in CalculateExit, an ATR unit with no ATR period draws nothing.
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            If mbUseClosePrice Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If


            ' GetNextTrade fills in the start record, the plot end, the next entry and exit
            ' records, the entry price and the direction. It returns False when no trade remains.
            bIsTradeActive = oSignals.GetNextTrade(0, nStartRec, nEndPlot, nNextEntryRec, nNextExitRec, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bIsTradeActive And nStartRec = 0 Then bIsTradeActive = oSignals.GetNextTrade(nNextEntryRec, nStartRec, nEndPlot, nNextEntryRec, nNextExitRec, fEntryValue, bLong)
            ' The nStartRec > 0 test also ends the walk if a later call returns record 0.
            Do While bIsTradeActive = True And nStartRec > 0

                If mafParamValue(3) > 0 Then
                    ' A longer trade is drawn only up to the time limit, as CalculateExit scans it.
                    If nEndPlot > nStartRec + mafParamValue(3) Then nEndPlot = nStartRec + CInt(mafParamValue(3))
                End If
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryValue = oDP.Open(nStartRec)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryValue = oDP.Close(nStartRec - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLong Then
                            fEntryValue = oDP.High(nStartRec - 1)
                        Else
                            fEntryValue = oDP.Low(nStartRec - 1)
                        End If
                End Select

                ' The levels match CalculateExit's, because both call GetStop after the same entry
                ' adjustment.
                fStop = GetStop(oDP, oIndicators, bLong, nStartRec, fEntryValue, fThreshold)
                nExitBar = nEndPlot
                For i = nStartRec To nEndPlot
                    ' And binds tighter than Or, so this reads as (long and the high reaches the
                    ' threshold) or (short and the low reaches it) or mbActive; with mbActive the
                    ' first bar matches at once. nExitBar here marks the arming bar, or stays at
                    ' nEndPlot if the threshold is never reached.
                    If bLong And afHigh(i) >= fThreshold Or Not bLong And afLow(i) <= fThreshold Or mbActive Then
                        nExitBar = i
                        Exit For
                    End If
                Next i

                'setup the start entry line
                fPriceMax = IIf(bLong, afHigh(nStartRec), afLow(nStartRec))
                ' Despite the names, fPriceMax becomes the lowest and fPriceMin the highest of the
                ' entry bar's high (long) or low (short), the threshold and the stop, so the
                ' vertical line spans all three. Long example: high 101, threshold 102 and stop
                ' 100 give a span from 100 to 102.
                fPriceMax = IIf(fPriceMax < fThreshold, fPriceMax, fThreshold)
                fPriceMax = IIf(fPriceMax < fStop, fPriceMax, fStop)
                fPriceMin = IIf(bLong, afHigh(nStartRec), afLow(nStartRec))
                fPriceMin = IIf(fPriceMin > fThreshold, fPriceMin, fThreshold)
                fPriceMin = IIf(fPriceMin > fStop, fPriceMin, fStop)

                PlotLine(nStartRec, fPriceMax, nStartRec, fPriceMin, 1, afPriceMinLine, afPriceMaxLine, afStartBarLine, afEndBarLine, j)
                ' The threshold and stop segments run to the arming bar with 1 as the fifth
                ' argument; the stop segment after arming passes 0 instead.
                PlotLine(nStartRec, fThreshold, nExitBar, fThreshold, 1, afPriceMinLine, afPriceMaxLine, afStartBarLine, afEndBarLine, j)
                PlotLine(nStartRec, fStop, nExitBar, fStop, 1, afPriceMinLine, afPriceMaxLine, afStartBarLine, afEndBarLine, j)
                PlotLine(nExitBar, fStop, nEndPlot, fStop, 0, afPriceMinLine, afPriceMaxLine, afStartBarLine, afEndBarLine, j)
                ' The next search starts at the next entry record returned by the previous call.
                bIsTradeActive = oSignals.GetNextTrade(nNextEntryRec, nStartRec, nEndPlot, nNextEntryRec, nNextExitRec, fEntryValue, bLong)
            Loop
            'plot the stop line
            PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afPriceMinLine, afPriceMaxLine, afStartBarLine, _
                    afEndBarLine, j, manLineColor, manLineStyle, manLineWidth)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End If
    ''' <summary>
    ''' Only index 1, the Stop parameter, is reported as adjustable; every other index, including
    ''' Threshold, returns False.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                'actually the first threhold value is fixed in the ATR case?
                Return nParamIndex = 1
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

End Class
