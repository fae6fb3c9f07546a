' Implements a Rule of Eights trailing stop. The stop starts one band on the losing side of the
' entry value and moves one band in the trade's favour for each band the price passes. GetStop
' turns the Band parameter into a price distance (ATR, percent, pips or points), and
' CalculateExit, CalculateParam and Plot each choose the entry value the same way before calling
' it. CalculateExit walks the bars from entry to find the exit, CalculateParam solves the Offset
' parameter so the initial stop lands on a requested level, and Plot redraws the stop path for
' every trade. All three read the shared mafParamValue array, and CalculateParam writes its Offset
' slot, which the other two then add to their starting levels.
Option Strict Off
Option Explicit On
Imports ZenveLor
Public Class CStops_Eights
    Inherits ZenveLor.CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Eights Stop", "Eights", "Rule of Eights: raises the stop one band each time price passes the next band.")
        ' Parameters are Band (default 2), ATR Period (14, read only in ATR mode), Maximum Bars
        ' (0, meaning no limit on how far the stop is tracked) and Offset (0, added to the initial
        ' stop and the first trigger level). Their indexes 0 to 3 in mafParamValue follow this
        ' order.
        InitializeParameters(4, New String() {"Band", "ATR Period", "Maximum Bars", "Offset"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {2, 14, 0, 0})
        ' Two display lines are declared; Plot passes line index 0 or 1 to PlotLine.
        InitializeDisplaySettings(2, New String() {"Stop", "Inactive Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


    '''''''''''''''''''''''''''''''''''''''
    '   Properties
    '''''''''''''''''''''''''''''''''''''''
#Region "Properties"
    Public Overrides ReadOnly Property Summary() As String
        Get
            ' Builds the description from the Band parameter and a word for the current price
            ' unit; any unit not listed gets no unit word.
            Dim sError As String = String.Empty
            Dim sRetVal As String

            Try
                Select Case mnUnit
                    Case ZenveLor.enuPriceUnit.enuPriceUnitATR
                        sRetVal = "Rule of Eights exit with bands of " & mafParamValue(0).ToString & " ATR."
                    Case ZenveLor.enuPriceUnit.enuPriceUnitPercent
                        sRetVal = "Rule of Eights exit with bands of " & mafParamValue(0).ToString & " percent."
                    Case ZenveLor.enuPriceUnit.enuPriceUnitPoints
                        sRetVal = "Rule of Eights exit with bands of " & mafParamValue(0).ToString & " points."
                    Case ZenveLor.enuPriceUnit.enuPriceUnitPip
                        sRetVal = "Rule of Eights exit with bands of " & mafParamValue(0).ToString & " PIPs."
                    Case Else
                        sRetVal = "Rule of Eights exit with bands of " & mafParamValue(0).ToString & "."
                End Select

                Summary = sRetVal
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError) = True
                ' The When filter means only exceptions that FilterNativeException accepts are
                ' caught and logged here; others propagate to the caller. If one is caught,
                ' Summary is never assigned and returns Nothing.
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Get
    End Property

    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sError As String = String.Empty
            Dim bRetVal As Boolean

            Try
                ' Only the Offset parameter (index 3) is reported as adjustable, and it is the one
                ' CalculateParam solves for.
                bRetVal = (nParamIndex = 3)

                ParamAdjustable = bRetVal
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError) = True
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Get
    End Property

#End Region


    '''''''''''''''''''''''''''''''''''''''
    '   Class Methods
    '''''''''''''''''''''''''''''''''''''''
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        ' Scans from the entry bar to an end bar and fills tExitInfo. nExitBar comes in as the
        ' last bar to scan and is overwritten only when the stop is hit; if no hit occurs, the
        ' loss levels and active flag reflect the last bar scanned.
        Dim sError As String = String.Empty
        Dim fStop As Single
        Dim fLevel As Single
        Dim bar As Integer
        Dim lEndBar As Integer
        Dim fHighSeries() As Single
        Dim fLowSeries() As Single
        Dim fHighExitSeries() As Single
        Dim fLowExitSeries() As Single

        Try
            ' The entry options read the bar before entry and GetStop reads the ATR there, so an
            ' entry at record 0 or earlier has no prior bar and leaves tExitInfo untouched.
            If lEntryRec <= 0 Then
                Exit Sub
            End If

            ' In ATR mode, an ATR period of zero or less cannot be computed, so no exit is
            ' calculated.
            If (mafParamValue(1) <= 0) AndAlso (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR) Then Exit Sub

            ' The entry reference can be replaced by the entry bar's open, the previous bar's
            ' close, or the previous bar's low (long) or high (short).
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    ' The given entry value is used as it is
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong = True Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            fStop = GetStop(oDP, oIndicators, lEntryRec, fEntryValue)


            ' A band of zero or less cannot be stepped through the loops below, so it ends the
            ' calculation with tExitInfo unchanged.
            If fStop <= 0 Then
                Exit Sub
            End If

            ' The stop starts inactive: until price first passes a band, no bar can trigger this
            ' exit.
            tExitInfo.bActive = False
            ' The initial stop is one band on the losing side plus Offset, rounded to the tick
            ' size. fLevel is the first trigger, one band on the winning side plus Offset.
            ' Example: a long entry of 100 with Percent unit, Band 2 and Offset 0 gives a band of
            ' 2, a stop of 98 and a trigger of 102.
            tExitInfo.fCurrentLossLevel = ZenveLor.CStopBase.RoundLevel(fEntryValue + CSng(IIf(bLong, -fStop, fStop)) + mafParamValue(3), oDP.TickSize)
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
            fLevel = fEntryValue + CSng(IIf(bLong, fStop, -fStop)) + mafParamValue(3)

            ' With Maximum Bars set, the scan ends at entry plus that many bars unless the
            ' incoming exit bar is not later. Example: with Maximum Bars 5, an entry at bar 40 and
            ' an exit bar of 60, the scan runs through bar 45.
            If mafParamValue(2) > 0 Then
                If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then
                    lEndBar = lEntryRec + CInt(mafParamValue(2))
                Else
                    lEndBar = tExitInfo.nExitBar
                End If
            Else
                lEndBar = tExitInfo.nExitBar
            End If

            ' The exit series decide whether the stop is hit: closes when bCloseThruStop is set,
            ' otherwise lows for longs and highs for shorts. The series below decide when a band
            ' is passed.
            If bCloseThruStop = True Then
                fHighExitSeries = oDP.ArrClose()
                fLowExitSeries = oDP.ArrClose()
            Else
                fHighExitSeries = oDP.ArrHigh()
                fLowExitSeries = oDP.ArrLow()
            End If

            If mbUseClosePrice = True Then
                fHighSeries = oDP.ArrClose()
                fLowSeries = oDP.ArrClose()
            Else
                fHighSeries = oDP.ArrHigh()
                fLowSeries = oDP.ArrLow()
            End If
            If bLong = True Then
                For bar = lEntryRec To lEndBar
                    ' A raise computed on a bar takes effect from the next bar, because the
                    ' current level is refreshed only here, at the start of each bar and before
                    ' the hit test.
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    ' The hit test uses the level in force before this bar's raise, and it applies
                    ' only once the stop is active.
                    If (tExitInfo.bActive = True) And (fLowExitSeries(bar) <= tExitInfo.fCurrentLossLevel) Then
                        tExitInfo.nExitBar = bar
                        tExitInfo.nSigExit = ZenveLor.enuStops.enuStopEights
                        Exit Sub
                    End If

                    ' Price must be strictly above the trigger to start a raise; the loop below
                    ' then also counts an exact touch of each further band.
                    If fLowSeries(bar) > fLevel Then
                        ' These guards abandon the scan, leaving the stop where it is, when price
                        ' is more than 100 bands beyond the trigger or the trigger is more than
                        ' 10000 bands from zero. This bounds the number of loop passes.
                        If (fLowSeries(bar) - fLevel) / fStop > 100 Then
                            Exit Sub
                        End If
                        If Math.Abs(fLevel / fStop) > 10000 Then
                            Exit Sub
                        End If
                        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                        ' Each band passed raises the next stop by one band and moves the trigger
                        ' up one band. Continuing the example, a low of 105.5 against a trigger of
                        ' 102 passes 102 and 104, so the next stop becomes 102 and the trigger
                        ' 106.
                        Do While (fLowSeries(bar) >= fLevel)
                            tExitInfo.fNextLossLevel = ZenveLor.CStopBase.RoundLevel(tExitInfo.fNextLossLevel + fStop, oDP.TickSize)
                            fLevel += fStop
                        Loop
                        ' nActiveBar records the latest bar on which the stop moved.
                        tExitInfo.bActive = True
                        tExitInfo.nActiveBar = bar
                    End If
                Next bar
            Else
                ' The short side mirrors the long side: highs at or below the trigger lower the
                ' stop by one band for each band passed. Unlike the long side, touching the
                ' trigger exactly already counts.
                For bar = lEntryRec To lEndBar
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    If (tExitInfo.bActive = True) And (fHighExitSeries(bar) >= tExitInfo.fCurrentLossLevel) Then
                        tExitInfo.nExitBar = bar
                        tExitInfo.nSigExit = ZenveLor.enuStops.enuStopEights
                        Exit Sub
                    End If
                    If fHighSeries(bar) <= fLevel Then
                        If (fLevel - fHighSeries(bar)) / fStop > 100 Then
                            Exit Sub
                        End If
                        If Math.Abs(fLevel / fStop) > 10000 Then
                            Exit Sub
                        End If
                        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                        Do While (fHighSeries(bar) <= fLevel)
                            tExitInfo.fNextLossLevel = ZenveLor.CStopBase.RoundLevel(tExitInfo.fNextLossLevel - fStop, oDP.TickSize)
                            fLevel -= fStop
                        Loop
                        tExitInfo.bActive = True
                        tExitInfo.nActiveBar = bar
                    End If
                Next bar
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError) = True
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub


    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        ' Solves the Offset parameter so that the initial stop equals the caller's fStopLevel. If
        ' the entry bar itself already passes one or more bands, it then moves fStopLevel by those
        ' bands and stores the matching Offset. Only the entry bar is examined, and levels here
        ' are not rounded to the tick size.
        Dim sError As String = String.Empty
        Dim fStop As Single
        Dim fInitLevel As Single
        Dim fLevel As Single
        Dim fHighSeries() As Single
        Dim fLowSeries() As Single

        Try
            If lEntryRec <= 0 Then
                Exit Sub
            End If

            If (mafParamValue(1) <= 0) AndAlso (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR) Then Exit Sub

            If mbUseClosePrice = True Then
                fHighSeries = oDP.ArrClose()
                fLowSeries = oDP.ArrClose()
            Else
                fHighSeries = oDP.ArrHigh()
                fLowSeries = oDP.ArrLow()
            End If

            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    ' The given entry value is used as it is
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong = True Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            fStop = GetStop(oDP, oIndicators, lEntryRec, fEntryValue)

            fInitLevel = CSng(IIf(bLong, fEntryValue - fStop, fEntryValue + fStop))
            ' Offset is the gap between the requested level and the plain one-band stop, so the
            ' trigger below shifts by the same amount. Example: a long entry of 100, a band of 2
            ' and a requested stop of 97 give Offset -1 and a trigger of 101.
            mafParamValue(3) = fStopLevel - fInitLevel
            fLevel = fEntryValue + CSng(IIf(bLong, fStop, -fStop)) + mafParamValue(3)

            If bLong = True Then
                If fLowSeries(lEntryRec) > fLevel Then
                    If (fLowSeries(lEntryRec) - fLevel) / fStop > 100 Then
                        Exit Sub
                    End If
                    If Math.Abs(fLevel / fStop) > 10000 Then
                        Exit Sub
                    End If

                    ' Continuing the example, an entry-bar low of 101.5 passes 101 once, so
                    ' fStopLevel becomes 99 and the trigger 103.
                    Do While fLowSeries(lEntryRec) >= fLevel
                        fStopLevel += fStop
                        fLevel += fStop
                    Loop
                End If
            Else
                If fHighSeries(lEntryRec) <= fLevel Then
                    If (fLevel - fHighSeries(lEntryRec)) / fStop > 100 Then
                        Exit Sub
                    End If
                    If Math.Abs(fLevel / fStop) > 10000 Then
                        Exit Sub
                    End If

                    Do While fHighSeries(lEntryRec) <= fLevel
                        fStopLevel -= fStop
                        fLevel -= fStop
                    Loop
                End If
            End If

            ' Offset is recomputed so that it carries any band steps taken on the entry bar; in
            ' the example it becomes 99 minus 98, that is 1. On the early exits above, Offset
            ' keeps the value set before the loop and fStopLevel is unchanged.
            mafParamValue(3) = fStopLevel - fInitLevel

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError) = True
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        ' Walks every trade from the signals object and rebuilds the stop path bar by bar from the
        ' same starting levels as CalculateExit. Horizontal and vertical segments are collected in
        ' the pf arrays and drawn in one call at the end.
        Dim sError As String = String.Empty
        Dim lEntry As Integer
        Dim lExit As Integer
        Dim lNextRec As Integer
        Dim lSignalNo As Integer
        Dim bFlatAfter As Boolean
        Dim bLong As Boolean
        Dim pfX1()() As Single
        Dim pfY1()() As Single
        Dim pnBarShift() As Integer
        Dim pnSignalNo() As Short
        Dim fEntryValue As Single
        Dim fHighSeries() As Single
        Dim fLowSeries() As Single
        Dim bar As Integer
        Dim bTradeFound As Boolean
        Dim lRetCode As Integer
        Dim fStop As Single
        Dim fLevel_l As Single
        Dim fStopLevel As Single
        Dim lActualEntry As Integer
        Dim fStop_l As Single

        Try
            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            If (mafParamValue(1) <= 0) AndAlso (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR) Then Exit Sub

            If mbUseClosePrice = True Then
                fHighSeries = oDP.ArrClose()
                fLowSeries = oDP.ArrClose()
            Else
                fHighSeries = oDP.ArrHigh()
                fLowSeries = oDP.ArrLow()
            End If

            bTradeFound = oSignals.GetNextTrade(0, lEntry, lExit, lNextRec, lSignalNo, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bTradeFound And lEntry = 0 Then bTradeFound = oSignals.GetNextTrade(lNextRec, lEntry, lExit, lNextRec, lSignalNo, fEntryValue, bLong)

            ' lEntry must be greater than zero because the entry options read the bar before
            ' entry.
            Do While bTradeFound And (lEntry > 0)
                bFlatAfter = False
                ' A trade lasting longer than parameter 2 bars is drawn only up to that many
                ' bars after entry, matching the scan limit in CalculateExit.
                If (mafParamValue(2) > 0) AndAlso (lExit > lEntry + mafParamValue(2)) Then
                    lExit = lEntry + CInt(mafParamValue(2))
                End If

                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        ' The trade's entry value is used as it is
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryValue = oDP.Open(lEntry)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryValue = oDP.Close(lEntry - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLong = True Then
                            fEntryValue = oDP.Low(lEntry - 1)
                        Else
                            fEntryValue = oDP.High(lEntry - 1)
                        End If
                End Select

                fStop = GetStop(oDP, oIndicators, lEntry, fEntryValue)

                ' Exit Sub here ends the whole plot, so the final PlotPriceMultiLine call is
                ' skipped as well.
                If fStop <= 0 Then
                    Exit Sub
                End If

                ' The starting stop and trigger are computed as in CalculateExit. lActualEntry
                ' marks where the current flat segment starts.
                fStopLevel = ZenveLor.CStopBase.RoundLevel(fEntryValue + CSng(IIf(bLong, -fStop, fStop)) + mafParamValue(3), oDP.TickSize)
                fLevel_l = fEntryValue + CSng(IIf(bLong, fStop, -fStop)) + mafParamValue(3)
                lActualEntry = lEntry

                For bar = lEntry To lExit
                    ' Here the drawn level steps on the crossing bar itself, and there is no hit
                    ' test: the path is drawn up to the trade's own exit, clipped by Maximum Bars.
                    If ((bLong = True) And (fLowSeries(bar) >= fLevel_l)) Or ((bLong = False) And (fHighSeries(bar) <= fLevel_l)) Then
                        ' fStop_l keeps the level from before this bar's step, for the flat
                        ' segment that ends here and for the start of the vertical step.
                        fStop_l = fStopLevel

                        If (fLowSeries(bar) - fLevel_l) / fStop > 100 Then
                            Exit Sub
                        End If
                        If Math.Abs(fLevel_l / fStop) > 10000 Then
                            Exit Sub
                        End If

                        Do While ((bLong = True) And (fLowSeries(bar) >= fLevel_l)) Or ((bLong = False) And (fHighSeries(bar) <= fLevel_l))
                            If fStop > 0 Then
                                fStopLevel = ZenveLor.CStopBase.RoundLevel(fStopLevel + CSng(IIf(bLong, fStop, -fStop)), oDP.TickSize)
                                fLevel_l += CSng(IIf(bLong, fStop, -fStop))
                            Else
                                Exit Do
                            End If
                        Loop
                        ' The first flat segment of a trade, drawn before any step, passes line
                        ' index 1; later flat segments pass 0.
                        If bFlatAfter Then
                            PlotLine(lActualEntry, fStop_l, bar, fStop_l, 0, pfX1, pfY1, pnBarShift, pnSignalNo, lRetCode)
                        Else
                            PlotLine(lActualEntry, fStop_l, bar, fStop_l, 1, pfX1, pfY1, pnBarShift, pnSignalNo, lRetCode)
                        End If
                        ' A vertical segment on the crossing bar runs from the old level to the
                        ' new one, and the next flat segment starts from this bar.
                        PlotLine(bar, fStop_l, bar, fStopLevel, 1, pfX1, pfY1, pnBarShift, pnSignalNo, lRetCode)

                        lActualEntry = bar
                        bFlatAfter = True
                    End If
                Next bar
                ' The last segment runs from the final step, or from the entry if there was none,
                ' to the exit bar at the last stop level.
                If bFlatAfter Then
                    PlotLine(lActualEntry, fStopLevel, lExit, fStopLevel, 0, pfX1, pfY1, pnBarShift, pnSignalNo, lRetCode)
                Else
                    PlotLine(lActualEntry, fStopLevel, lExit, fStopLevel, 1, pfX1, pfY1, pnBarShift, pnSignalNo, lRetCode)
                End If


                ' Passing lNextRec from the previous call makes the search continue after the
                ' current trade.
                bTradeFound = oSignals.GetNextTrade(lNextRec, lEntry, lExit, lNextRec, lSignalNo, fEntryValue, bLong)
            Loop

            ' All collected segments are drawn over the full record range with the configured
            ' colours, styles and widths.
            PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, pfX1, pfY1, pnBarShift, pnSignalNo, lRetCode, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError) = True
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Private Function GetStop(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single
        ' Returns the band as a price distance for the current unit. Example: in ATR unit, Band 2
        ' with an ATR of 1.5 on the bar before entry gives 3.
        Dim fAtr As Single
        Dim fStop As Single


        If mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then
            fAtr = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
            ' If the ATR is not a positive value below 1E+38, or Band is not positive, the band
            ' falls back to 1 percent of the entry value.
            If (fAtr > -1.0E+38) And (fAtr < 1.0E+38) And (fAtr > 0) And (mafParamValue(0) > 0) Then
                fStop = mafParamValue(0) * fAtr
            Else
                fStop = fEntryValue * 0.01F
            End If
        ElseIf mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPercent Then
            ' In Percent unit, Band 2 on an entry of 50 gives 1.
            fStop = (fEntryValue * mafParamValue(0) / 100)
        ElseIf (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPip) AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            fStop = (mafParamValue(0) * CSng(oDP.ProfitData.Pip))
        Else
            fStop = (mafParamValue(0))
        End If

        GetStop = fStop
    End Function
End Class
