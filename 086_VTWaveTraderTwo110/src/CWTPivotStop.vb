' Builds a protective stop for a wave-pivot system: GetLongPivot or GetShortPivot replays the
' pivot indicator bar by bar up to the bar before entry to find the latest pivot. If no pivot
' qualifies, the stop falls back to 2% beyond the entry price. The stop is then pushed further
' from price by the Margin parameter, read as ATRs, percent, pips or raw price. CalculateExit
' scans forward for the first bar that crosses this fixed level, and Plot draws the same level for
' every trade. CalculateParam works backwards from a chosen stop level to the Margin value, which
' is the only parameter reported as adjustable.
Option Explicit On

Imports ZenveLor

Public Class CWTPivotStop
    Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Wave Trader Pivot Stop", "WTPS", "Protective stop a margin beyond the last wave pivot before the entry, in ATRs, percent or pips.")
        ' Parameters are read by index elsewhere: 0 is pivot sensitivity, 1 the period count for
        ' ATR and the pivot warm-up, 2 the margin. Their defaults are 2, 14 and 0.5.
        InitializeParameters(3, New String() {"Pivot Sensitivity", "ATR Periods", "Margin"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {2, 14, 0.5})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, False, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(1, New String() {"Stop"})
    End Sub
    ''' <summary>
    ''' On input tExitInfo.nExitBar is the last bar to scan. It is overwritten only when the stop is
    ''' hit; otherwise only the active flag and loss levels change.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryPrice As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim LossPoint() As Single
        Dim fStop As Single
        Dim fThreeBarHigh() As Single
        Dim fThreeBarLow() As Single
        Dim nEndRec As Integer
        Dim lRec As Integer
        Dim fDiff As Single
        Dim NativeErrorInfo As String = String.Empty

        Try
            'checks
            ReDim LossPoint(oDP.NumRec - 1)
            ReDim fThreeBarLow(oDP.NumRec - 1)

            ' Entry on bar 0 is rejected because the ATR margin is read at the bar before entry.
            If lEntryRec <= 0 Then Exit Sub
            ' CInt rounds, so a period value below 0.5 becomes 0 and the method returns without
            ' touching tExitInfo.
            If CInt(mafParamValue(1)) < 1 Then Exit Sub

            If bLong = True Then
                ' If no pivot qualifies the stop sits 2% beyond entry, e.g. entry 100 gives 98 for
                ' a long and 102 for a short.
                If GetLongPivot(oDP, oIndicators, lEntryRec, fStop) = False Then
                    fStop = 0.98 * fEntryPrice
                End If
            Else
                If GetShortPivot(oDP, oIndicators, lEntryRec, fStop) = False Then
                    fStop = 1.02 * fEntryPrice
                End If
            End If

            ' With ATR units, margin 0.5 and an ATR of 2.0 give fDiff 1.0. With percent units the
            ' base is the pivot, so 98 and 0.5 give 0.49. Pips scale by the pip size only for
            ' forex symbols; any other unit uses the margin as a raw price distance.
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                fDiff = mafParamValue(2) * oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                fDiff = fStop * (mafParamValue(2) / 100)
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    fDiff = mafParamValue(2) * oDP.ProfitData.Pip
                Else
                    fDiff = mafParamValue(2)
                End If
            Else
                fDiff = mafParamValue(2)
            End If

            ' The margin moves the stop away from price: below for longs, above for shorts. For
            ' example, pivot 98 and fDiff 1 give 97 long, while pivot 102 and fDiff 1 give 103
            ' short.
            fStop -= IIf(bLong, fDiff, -fDiff)

            With tExitInfo
                .bActive = True
                .fCurrentLossLevel = fStop
                ' The next level equals the current one, so the stop never trails.
                .fNextLossLevel = .fCurrentLossLevel

                Dim nEntryBar As Integer
                ' Read before the loop overwrites nExitBar. The scan covers the entry bar through
                ' this bar inclusive.
                nEntryBar = .nExitBar
                nEndRec = nEntryBar - lEntryRec

                ' With bCloseThruStop only a close through the level triggers; otherwise the bar's
                ' low (long) or high (short) is enough.
                If bCloseThruStop Then
                    If bLong = True Then
                        fThreeBarLow = oDP.ArrClose
                    Else
                        fThreeBarHigh = oDP.ArrClose
                    End If
                Else
                    If bLong = True Then
                        fThreeBarLow = oDP.ArrLow
                    Else
                        fThreeBarHigh = oDP.ArrHigh
                    End If
                End If

                If bLong = True Then
                    For lRec = lEntryRec To nEntryBar
                        'Protective stop & loss signal
                        If fThreeBarLow(lRec) <= .fCurrentLossLevel Then
                            .nExitBar = lRec
                            .nSigExit = enuStops.enuStopLossPivot
                            Exit Sub
                        End If
                    Next lRec
                Else 'short.
                    For lRec = lEntryRec To nEntryBar
                        'Protective stop & loss signal
                        If fThreeBarHigh(lRec) >= .fCurrentLossLevel Then
                            .nExitBar = lRec
                            .nSigExit = enuStops.enuStopLossPivot
                            Exit Sub
                        End If
                    Next lRec
                End If
            End With
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Walks every trade from GetNextTrade, rebuilding each stop the same way CalculateExit does,
    ''' and draws it as a flat line from entry to lEndRec.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim LossPoint() As Single
        Dim fThreeBarLow() As Single
        Dim tICBase As ZenveLor.INSEngine.TypeEntryInfo
        Dim lEntryRec As Integer
        Dim lEndRec As Integer
        Dim fEntryPrice As Single
        Dim bLong As Boolean
        Dim fStop As Single
        Dim fDiff As Single
        Dim bFound As Boolean
        Dim NativeErrorInfo As String = String.Empty

        Try
            'checks
            ReDim LossPoint(oDP.NumRec - 1)
            ReDim fThreeBarLow(oDP.NumRec - 1)
            ' With no records there is nothing to plot.
            If oDP.NumRec <= 0 Then Exit Sub

            bFound = oSignals.GetNextTrade(0, lEntryRec, lEndRec, tICBase.lExitRec, tICBase.nSignal, fEntryPrice, bLong)
            ' A first entry on bar 0 is skipped, because the margin reads the bar before entry.
            If bFound And lEntryRec = 0 Then bFound = oSignals.GetNextTrade(lEndRec, lEntryRec, lEndRec, tICBase.lExitRec, tICBase.nSignal, fEntryPrice, bLong)
            ' Stops when the first usable trade still starts at bar 0 or earlier.
            If lEntryRec <= 0 Then Exit Sub
            ' Each pass draws one trade, then searches onward from that trade's lEndRec.
            While bFound
                If bLong Then
                    If GetLongPivot(oDP, oIndicators, lEntryRec, fStop) = False Then
                        fStop = 0.98 * fEntryPrice
                    End If

                    If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                        fDiff = mafParamValue(2) * oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                    ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                        fDiff = fStop * (mafParamValue(2) / 100)
                    ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
                        If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                            fDiff = mafParamValue(2) * oDP.ProfitData.Pip
                        Else
                            fDiff = mafParamValue(2)
                        End If
                    Else
                        fDiff = mafParamValue(2)
                    End If
                    ' For a long the margin is subtracted, keeping the line below the pivot.
                    fStop = fStop - fDiff

                    oPlot.PlotPriceLine(lEntryRec, fStop, lEndRec, fStop, manLineColor(0), LineStyle(0), LineWidth(0))
                Else 'short
                    If GetShortPivot(oDP, oIndicators, lEntryRec, fStop) = False Then
                        fStop = 1.02 * fEntryPrice
                    End If

                    If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                        fDiff = mafParamValue(2) * oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                    ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                        fDiff = fStop * (mafParamValue(2) / 100)
                    ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
                        If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                            fDiff = mafParamValue(2) * oDP.ProfitData.Pip
                        Else
                            fDiff = mafParamValue(2)
                        End If
                    Else
                        fDiff = mafParamValue(2)
                    End If
                    ' For a short the margin is added, keeping the line above the pivot.
                    fStop = fStop + fDiff

                    oPlot.PlotPriceLine(lEntryRec, fStop, lEndRec, fStop, manLineColor(0), manLineStyle(0), manLineWidth(0))
                End If
                ' The search resumes from the previous trade's end so trades are visited in order
                ' without repeats.
                bFound = oSignals.GetNextTrade(lEndRec, lEntryRec, lEndRec, tICBase.lExitRec, tICBase.nSignal, fEntryPrice, bLong)
            End While
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a fixed label. If a filtered exception is logged, the property returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim NativeErrorInfo As String = String.Empty

            Try
                Dim Text As String
                Text = "Wave Trader Stop"

                Summary = Text
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Solves for the Margin that would place the stop at fStopLevel. It finds the same pivot as
    ''' CalculateExit, takes the distance to the requested level and converts it into the current
    ''' unit, writing the result to parameter 2.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim NativeErrorInfo As String = String.Empty
        Dim fDiff As Single
        Dim fStop As Single
        Dim fATR As Single

        Try
            'checks
            If fStopLevel <= 0 Then Exit Sub
            If lEntryRec <= 0 Then Exit Sub

            If bLong = True Then
                If GetLongPivot(oDP, oIndicators, lEntryRec, fStop) = False Then
                    fStop = 0.98 * fEntryValue
                End If
            Else
                If GetShortPivot(oDP, oIndicators, lEntryRec, fStop) = False Then
                    fStop = 1.02 * fEntryValue
                End If
            End If

            ' Long pivot 98 with requested level 97 gives fDiff 1. If the level lies on the price
            ' side of the pivot, fDiff and the resulting margin are negative.
            fDiff = IIf(bLong, fStop - fStopLevel, fStopLevel - fStop)

            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                fATR = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                ' Margin changes only for a positive, finite-range ATR, which avoids dividing by
                ' zero; otherwise the old margin is kept. For example, ATR 2 and fDiff 1 give
                ' margin 0.5.
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then mafParamValue(2) = fDiff / fATR
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                ' Uses the pivot as base to match CalculateExit: 100 * 1 / 98 is about 1.02%, and
                ' 98 * 1.02% gives back 1.
                mafParamValue(2) = 100 * fDiff / fStop
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    mafParamValue(2) = fDiff / oDP.ProfitData.Pip
                Else
                    mafParamValue(2) = fDiff
                End If
            Else
                mafParamValue(2) = fDiff
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
        End Try
    End Sub
    Default Public Overloads Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim NativeErrorInfo As String = String.Empty

            Try
                ' Only Margin is adjustable, matching CalculateParam, which writes index 2 and
                ' nothing else.
                ParamAdjustable = (nParamIndex = 2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
            End Try
        End Get
    End Property

    'Support routines
    Friend Function GetLongPivot(ByRef odp As CNSDPBase, ByRef oIndicators As CIndicatorLibBase, ByRef nEntry As Integer, ByRef fStop As Single) As Boolean
        ' Returns True with fStop set when a usable long pivot exists before nEntry. Returning
        ' False leaves the caller to apply its 2% fallback, and fStop may still have been written.
        Dim NumPivots As Integer
        Dim lIndex As Integer
        Dim fPrice As Single
        Dim PP As Single
        Dim lStart As Integer
        Dim pLong() As Single
        Dim pShort() As Single
        Dim Percent As Single
        Dim ATR As Single
        Dim pLongTrend As Integer
        Dim ETrendDateArray() As Integer
        Dim iStartDateArray() As Integer
        Dim bIsLongPivot As Boolean
        Dim fRelevantPivot() As Single
        Dim fRelevantPivotStop() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afClose() As Single

        ' Sizes the indicator's working arrays to three elements and is passed to the pivot
        ' initialiser.
        Dim lDAYS As Integer = 1

        Percent = ParameterValue(0)
        ATR = ParameterValue(2)

        ReDim ETrendDateArray(lDAYS + 1)
        ReDim iStartDateArray(lDAYS + 1)
        ReDim fRelevantPivotStop(odp.NumRec - 1)
        ReDim pLong(lDAYS + 1)
        ReDim pShort(lDAYS + 1)
        ReDim fRelevantPivot(odp.NumRec - 1)

        ' Warm-up length: 14 periods give lStart 29, so the entry must be after bar 29 and the
        ' series must reach bar 29.
        lStart = 2 * CInt(ParameterValue(1)) + 1
        If lStart > odp.NumRec - 1 Then Exit Function
        If nEntry <= lStart Then Exit Function

        afHigh = odp.ArrHigh
        afLow = odp.ArrLow
        afClose = odp.ArrClose
        ' Fills a volatility series over all bars, which indWTPivots then reads; failure returns
        ' False.
        If Not oIndicators.indWildersVolatility(0, odp.NumRec, afHigh, afLow, afClose, CInt(ParameterValue(1)), fRelevantPivotStop) Then Exit Function

        ' Seeds the pivot state variables, which indWTPivots updates ByRef on every bar, so the
        ' loop must run in bar order from lStart.
        oIndicators.indInitializeWTPivots(afHigh, afLow, afClose, _
                                        NumPivots, PP, pLongTrend, ETrendDateArray, _
                                        pLong, iStartDateArray, pShort, _
                                        bIsLongPivot, lDAYS, lStart)

        For lIndex = lStart To nEntry - 1
            oIndicators.indWTPivots(afHigh(lIndex), afLow(lIndex), afClose(lIndex), _
                                    afClose, lIndex, NumPivots, PP, pLongTrend, _
                                    ETrendDateArray, pLong, iStartDateArray, pShort, _
                                    Percent, bIsLongPivot, fRelevantPivotStop)

            ' A new pivot replaces fPrice and the flag is cleared, so later bars keep the last
            ' pivot until another appears. Bars before the first pivot hold 0.
            If bIsLongPivot Then
                fPrice = pLong(0)
                bIsLongPivot = False
            End If
            fRelevantPivot(lIndex) = fPrice
        Next lIndex

        ' If the close before entry is already below the latest pivot, the PP value is used
        ' instead of the pivot.
        fStop = IIf(afClose(nEntry - 1) < fRelevantPivot(nEntry - 1), PP, fRelevantPivot(nEntry - 1))
        ' Succeeds only after some pivot was found and when the prior close is at or above the
        ' chosen level. For example, pivot 95 and close 97 give stop 95.
        If fRelevantPivot(nEntry - 1) <> 0 AndAlso afClose(nEntry - 1) >= fStop Then GetLongPivot = True
    End Function
    ''' <summary>
    ''' Mirror of GetLongPivot for shorts. It takes pShort(0) when the same pivot flag is raised and
    ''' requires the prior close to be at or below the chosen level.
    ''' </summary>
    Friend Function GetShortPivot(ByRef odp As CNSDPBase, ByRef oIndicators As CIndicatorLibBase, ByRef nEntry As Integer, ByRef fStop As Single) As Boolean
        Dim NumPivots As Integer
        Dim lIndex As Integer
        Dim fPrice As Single
        Dim PP As Single
        Dim lStart As Integer
        Dim pLong() As Single
        Dim pShort() As Single
        Dim Percent As Single
        Dim ATR As Single
        Dim pLongTrend As Integer
        Dim ETrendDateArray() As Integer
        Dim iStartDateArray() As Integer
        Dim bIsLongPivot As Boolean
        Dim fRelevantPivot() As Single
        Dim fRelevantPivotStop() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afClose() As Single

        Dim lDAYS As Integer = 1

        Percent = ParameterValue(0)
        ATR = ParameterValue(2)

        ReDim ETrendDateArray(lDAYS + 1)
        ReDim iStartDateArray(lDAYS + 1)
        ReDim fRelevantPivotStop(odp.NumRec - 1)
        ReDim pLong(lDAYS + 1)
        ReDim pShort(lDAYS + 1)
        ReDim fRelevantPivot(odp.NumRec - 1)

        lStart = 2 * CInt(ParameterValue(1)) + 1
        If lStart > odp.NumRec - 1 Then Exit Function
        If nEntry <= lStart Then Exit Function

        afHigh = odp.ArrHigh
        afLow = odp.ArrLow
        afClose = odp.ArrClose
        If Not oIndicators.indWildersVolatility(0, odp.NumRec, afHigh, afLow, afClose, CInt(ParameterValue(1)), fRelevantPivotStop) Then Exit Function

        oIndicators.indInitializeWTPivots(afHigh, afLow, afClose, _
                                        NumPivots, PP, pLongTrend, ETrendDateArray, _
                                        pLong, iStartDateArray, pShort, _
                                        bIsLongPivot, lDAYS, lStart)

        For lIndex = lStart To nEntry - 1
            oIndicators.indWTPivots(afHigh(lIndex), afLow(lIndex), afClose(lIndex), _
                                    afClose, lIndex, NumPivots, PP, pLongTrend, _
                                    ETrendDateArray, pLong, iStartDateArray, pShort, _
                                    Percent, bIsLongPivot, fRelevantPivotStop)

            If bIsLongPivot Then
                fPrice = pShort(0)
                bIsLongPivot = False
            End If

            fRelevantPivot(lIndex) = fPrice
        Next lIndex

        ' If the close before entry is above the latest pivot, the PP value is used instead.
        fStop = IIf(afClose(nEntry - 1) > fRelevantPivot(nEntry - 1), PP, fRelevantPivot(nEntry - 1))
        If afClose(nEntry - 1) <= fStop Then GetShortPivot = True
    End Function
End Class
