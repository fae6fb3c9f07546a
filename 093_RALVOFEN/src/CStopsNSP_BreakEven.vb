' Implements a break-even stop: the stop stays dormant until price reaches a threshold, then sits
' at a fixed distance from the entry price. GetStop turns the Threshold and Stop parameters into
' two price levels for one trade. CalculateExit scans the bars after entry against those levels,
' and Plot draws the same levels for every trade the signals report. CalculateParam and
' CalculateThreshold run the conversion backwards, turning a price level into the Stop or
' Threshold parameter in the current unit. Every method shares mafParamValue, mnUnit and
' mnEntryCalcOption, and each applies the same entry-price choice before it computes levels.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Reads mafParamValue, mnUnit, mnEntryCalcOption, mbActive, mbUseClosePrice and the line settings
''' without declaring them here; this class supplies only the break-even rules.
''' </summary>
Public Class CStopsNSP_BreakEven
    Inherits ZenveLor.CStopBase

    ''' <summary>
    ''' The parameter order set here is the index order every method reads from mafParamValue: 0
    ''' Threshold (default 2), 1 Stop (default 0.5), 2 ATR Period (default 14), 3 Maximum Bars
    ''' (default 0, which leaves Plot and CalculateExit uncapped).
    ''' </summary>
    Public Sub New()
        InitializeDescription("NSP-31 Break Even Stop", "NSP Break Even", "Once price reaches the threshold, holds the stop at a set distance from entry; the threshold and stop are in the stop's unit.")
        InitializeParameters(4, New String() {"Threshold", "Stop", "ATR Period", "Maximum Bars"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {2, 0.5, 14, 0})
        InitializeDisplaySettings(2, New String() {"Stop", "Threshold"})
        InitializeStop(False, True, ZenveLor.enuPriceUnit.enuPriceUnitPercent, True, True, True, ZenveLor.INSStops.enuEntryCalcOptions.enuEntry, True)
    End Sub

    ''' <summary>
    ''' Returns the stop price and writes the threshold price to fThresHold, both offset from
    ''' fEntryValue in the profit direction, so a positive Stop puts the stop on the winning side of
    ''' entry. Example in percent: entry 100, Threshold 2, Stop 0.5 gives long levels 102 and 100.5,
    ''' and short levels 98 and 99.5, each then passed through RoundLevel with the tick size.
    ''' </summary>
    Private Function GetStop(ByVal oDP As ZenveLor.CNSDPBase, _
     ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
       ByVal bLong As Boolean, _
     ByVal lEntryRec As Integer, _
      ByVal fEntryValue As Single, _
      ByRef fThresHold As Single) As Single

        Dim fStopLevel As Single

        ' ATR is taken at the entry record with the period in parameter 2, so both levels stay
        ' fixed for the whole trade.
        If mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then
            Dim fATR As Single = oDP.ATREx(lEntryRec, CInt(mafParamValue(2)))
            ' The ATR value is used only if it lies strictly between -1E+38 and 1E+38 and is above
            ' zero; otherwise the parameters are ignored and the distances become 20% of entry for
            ' the threshold and 1% for the stop.
            If (fATR > -1.0E+38) And (fATR < 1.0E+38) And (fATR > 0) Then
                fThresHold = mafParamValue(0) * fATR
                fStopLevel = mafParamValue(1) * fATR
            Else
                fThresHold = fEntryValue * 0.2F
                fStopLevel = fEntryValue * 0.01F
            End If

        ElseIf mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPercent Then
            fThresHold = fEntryValue * mafParamValue(0) / 100
            fStopLevel = fEntryValue * mafParamValue(1) / 100

        ElseIf (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Then
            ' Pip scaling applies only to forex symbols; a pip unit on any other symbol type falls
            ' to the Else branch.
            fThresHold = mafParamValue(0) * CSng(oDP.ProfitData.Pip)
            fStopLevel = mafParamValue(1) * CSng(oDP.ProfitData.Pip)

        Else
            ' Points, and pip on non-forex symbols, use the parameters directly as price
            ' distances.
            fThresHold = mafParamValue(0)
            fStopLevel = mafParamValue(1)
        End If

        ' Distances become absolute prices here: they are added to entry for longs and subtracted
        ' for shorts.
        fThresHold = RoundLevel(fEntryValue + CSng(IIf(bLong, fThresHold, -fThresHold)), oDP.TickSize)
        fStopLevel = RoundLevel(fEntryValue + CSng(IIf(bLong, fStopLevel, -fStopLevel)), oDP.TickSize)

        Return fStopLevel

    End Function

    ''' <summary>
    ''' Only index 1 (Stop) is reported adjustable. Any other index leaves the Select without a
    ''' Return, so the Get yields the Boolean default False, and it does the same after a logged
    ''' exception.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim strProcThrowDescrip As String = String.Empty

            Try

                Select Case nParamIndex
                    Case 1
                        Return True

                End Select

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strProcThrowDescrip)
                ' Only exceptions that FilterNativeException accepts reach this point; the log
                ' appends strProcThrowDescrip after the managed stack trace.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                   ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strProcThrowDescrip, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' Draws the threshold and stop lines that CalculateExit tests, using the same entry-price
    ''' option and bar cap. Segments for all trades collect in the afPrice, afDate, alRecords and
    ''' anLineColorIndex buffers with lDPIndex, and one PlotPriceMultiLine call at the end draws
    ''' them.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
     ByVal oSignals As ZenveLor.CSignalsBase, _
      ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
      ByVal oPlot As ZenveLor.CSystemPlotBase, _
       ByVal anLongAdvisor() As Short, _
       ByVal anShortAdvisor() As Short)

        Dim strProcThrowDescrip As String = String.Empty

        Try

            ' With no records there is nothing to draw. An ATR unit with a nonpositive period has
            ' no valid distance, and the Calculate methods use the same guard.
            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            If mafParamValue(2) <= 0 AndAlso mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            Dim aDPHigh() As Single
            Dim aDPLow() As Single

            ' When mbUseClosePrice is set, threshold touches are judged on closes, matching the
            ' activation arrays in CalculateExit.
            If mbUseClosePrice Then
                aDPHigh = oDP.ArrClose()
                aDPLow = oDP.ArrClose()
            Else
                aDPHigh = oDP.ArrHigh()
                aDPLow = oDP.ArrLow()
            End If

            Dim afPrice()() As Single = Nothing
            Dim afDate()() As Single = Nothing
            Dim alRecords() As Integer = Nothing
            Dim anLineColorIndex() As Short = Nothing
            Dim lDPIndex As Integer

            Dim bTradeLong As Boolean

            Dim fEntryLevel As Single
            Dim fEnterCandleWidthBarPrice As Single
            Dim fMaxHiLo As Single
            Dim fMinHiLo As Single

            Dim lExitIndex As Integer

            Dim lEnterCandleRange As Integer
            Dim lEntryTradeNum As Integer
            Dim lExitTradeNum As Integer
            Dim fEntryPrice As Single
            Dim lBarIndex As Integer
            Dim lLineIndex As Integer

            Dim bNextTrade As Boolean
            ' The first argument is the trade number to resume from, and the entry record, exit
            ' record, next trade number, entry price and direction are read back from the later
            ' arguments; each later call resumes from lExitTradeNum.
            bNextTrade = oSignals.GetNextTrade(0, lEnterCandleRange, lExitIndex, lExitTradeNum, lEntryTradeNum, _
                                               fEntryPrice, bTradeLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bNextTrade And lEnterCandleRange = 0 Then bNextTrade = oSignals.GetNextTrade(lExitTradeNum, lEnterCandleRange, lExitIndex, lExitTradeNum, lEntryTradeNum, _
                                               fEntryPrice, bTradeLong)

            ' The walk ends at the first call that reports no trade, or at a trade entering at
            ' record 0, because bar entry-1 must exist.
            While bNextTrade And (lEnterCandleRange > 0)

                ' A positive Maximum Bars cuts the drawn span to that many bars after entry; for
                ' example, entry 50, Maximum Bars 10 and exit 70 end the lines at 60.
                If mafParamValue(3) > 0 AndAlso lExitIndex > lEnterCandleRange + mafParamValue(3) Then
                    lExitIndex = lEnterCandleRange + CInt(mafParamValue(3))
                End If

                ' Picks the reference the levels are measured from: enuEntry keeps the signal's
                ' price, enuOpen uses the entry bar's open, enuClose uses the previous bar's
                ' close, and enuHighLow uses the previous bar's low for longs or its high for
                ' shorts. Each Calculate method repeats this Select so that plotted and tested
                ' levels agree.
                Select Case mnEntryCalcOption
                    Case ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
                    Case ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
                        fEntryPrice = oDP.Open(lEnterCandleRange)
                    Case ZenveLor.INSStops.enuEntryCalcOptions.enuClose
                        fEntryPrice = oDP.Close(lEnterCandleRange - 1)
                    Case ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow
                        If bTradeLong Then
                            fEntryPrice = oDP.Low(lEnterCandleRange - 1)
                        Else
                            fEntryPrice = oDP.High(lEnterCandleRange - 1)
                        End If
                End Select

                ' fEnterCandleWidthBarPrice receives the stop price and fEntryLevel receives the
                ' threshold price.
                fEnterCandleWidthBarPrice = GetStop(oDP, oIndicators, bTradeLong, _
                 lEnterCandleRange, fEntryPrice, fEntryLevel)
                ' fMinHiLo ends as the lowest of the entry bar's extreme (high for longs, low for
                ' shorts), the threshold and the stop, and forms the bottom of the vertical marker
                ' at the entry bar.
                fMinHiLo = CSng(IIf(bTradeLong, aDPHigh(lEnterCandleRange), aDPLow(lEnterCandleRange)))
                fMinHiLo = CSng(IIf((fMinHiLo < fEntryLevel), fMinHiLo, fEntryLevel))
                fMinHiLo = CSng(IIf((fMinHiLo < fEnterCandleWidthBarPrice), fMinHiLo, fEnterCandleWidthBarPrice))

                ' Defaults to the capped exit bar, so if the threshold is never touched, the
                ' threshold line and the first stop segment run all the way to the exit.
                lLineIndex = lExitIndex

                ' Finds the first bar after entry where price reaches the threshold; with mbActive
                ' set, the first bar ends the search at once. If the entry is at or after the
                ' exit, the loop does not run.
                For lBarIndex = lEnterCandleRange + 1 To lExitIndex

                    If ((bTradeLong And (aDPHigh(lBarIndex) >= fEntryLevel)) Or _
                     (Not bTradeLong And (aDPLow(lBarIndex) <= fEntryLevel))) Or (mbActive = True) Then
                        lLineIndex = lBarIndex
                        Exit For

                    End If

                Next

                ' fMaxHiLo is the matching highest of the three values and forms the top of the
                ' entry-bar marker.
                fMaxHiLo = CSng(IIf(bTradeLong, aDPHigh(lEnterCandleRange), aDPLow(lEnterCandleRange)))
                fMaxHiLo = CSng(IIf((fMaxHiLo > fEntryLevel), fMaxHiLo, fEntryLevel))
                fMaxHiLo = CSng(IIf((fMaxHiLo > fEnterCandleWidthBarPrice), fMaxHiLo, fEnterCandleWidthBarPrice))
                ' Vertical marker at the entry bar, drawn with color index 1.
                PlotLine(lEnterCandleRange, fMinHiLo, lEnterCandleRange, fMaxHiLo, 1, _
                 afPrice, afDate, alRecords, anLineColorIndex, lDPIndex)

                ' Threshold line from entry to the activation bar.
                PlotLine(lEnterCandleRange, fEntryLevel, lLineIndex, fEntryLevel, 1, _
                 afPrice, afDate, alRecords, anLineColorIndex, lDPIndex)

                PlotLine(lEnterCandleRange, fEnterCandleWidthBarPrice, lLineIndex, fEnterCandleWidthBarPrice, 1, _
                 afPrice, afDate, alRecords, anLineColorIndex, lDPIndex)

                ' The stop line is split at the activation bar: color index 1 before it, and color
                ' index 0 from activation to exit, where CalculateExit can fire. With no
                ' activation, both ends of this segment sit on the exit bar.
                PlotLine(lLineIndex, fEnterCandleWidthBarPrice, lExitIndex, fEnterCandleWidthBarPrice, 0, _
                 afPrice, afDate, alRecords, anLineColorIndex, lDPIndex)

                bNextTrade = oSignals.GetNextTrade(lExitTradeNum, lEnterCandleRange, lExitIndex, lExitTradeNum, lEntryTradeNum, _
                                                   fEntryPrice, bTradeLong)
            End While

            ' All buffered segments are drawn in one call across the full record range, using the
            ' configured colors, styles and widths.
            PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afPrice, afDate, alRecords, anLineColorIndex, lDPIndex, _
             manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strProcThrowDescrip)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strProcThrowDescrip, False)

        End Try

    End Sub

    ''' <summary>
    ''' Inverse of GetStop for parameter 1: converts the price in fStopLevel, which is only read,
    ''' into the Stop value in the current unit, measured from the same entry reference
    ''' CalculateExit uses. Example in percent: long entry 100 and stop 100.5 give 100 * 0.5 / 100 =
    ''' 0.5. No tick rounding is applied here, so GetStop may later move the level to a tick.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)

        Dim strProcThrowDescrip As String = String.Empty

        Try

            ' Record 0 has no previous bar for enuClose and enuHighLow, and a nonpositive price
            ' counts as no level; in either case the parameter is left unchanged.
            If lEntryRec <= 0 Then
                Exit Sub
            End If

            If fStopLevel <= 0 Then
                Exit Sub
            End If

            If mafParamValue(2) <= 0 AndAlso mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            Select Case mnEntryCalcOption
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow

                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If

            End Select

            'Stop Loss Level

            Dim fPriceDiff As Single

            ' The difference is positive when the stop lies on the profit side of entry (above for
            ' longs, below for shorts), matching the sign GetStop applies.
            If bLong Then
                fPriceDiff = fStopLevel - fEntryValue
            Else
                fPriceDiff = fEntryValue - fStopLevel
            End If

            If mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then

                Dim fATR As Single = oDP.ATREx(lEntryRec, CInt(mafParamValue(2)))

                ' If ATR is outside the accepted range, the parameter keeps its old value; the
                ' 20%/1% fallback in GetStop has no inverse here.
                If (fATR > -1.0E+38) And (fATR < 1.0E+38) And (fATR > 0) Then
                    mafParamValue(1) = fPriceDiff / fATR
                End If

            ElseIf mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPercent Then
                ' Percent of the entry reference; for example, entry 200 and a difference of 1
                ' give 0.5.
                mafParamValue(1) = 100 * fPriceDiff / fEntryValue

            ElseIf (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Then
                mafParamValue(1) = fPriceDiff / CSng(oDP.ProfitData.Pip)

            Else
                mafParamValue(1) = fPriceDiff
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strProcThrowDescrip)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strProcThrowDescrip, False)

        End Try

    End Sub

    ''' <summary>
    ''' The same inverse as CalculateParam, but the price in fStopLevel is read as a threshold level
    ''' and stored in parameter 0. Example in ATR units: short entry 50, level 47 and ATR 1.5 give
    ''' (50 - 47) / 1.5 = 2.
    ''' </summary>
    Public Overrides Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)

        Dim strProcThrowDescrip As String = String.Empty

        Try

            If lEntryRec <= 0 Then
                Exit Sub
            End If

            If fStopLevel <= 0 Then
                Exit Sub
            End If

            If mafParamValue(2) <= 0 AndAlso mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            Select Case mnEntryCalcOption
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If

            End Select

            'Profit Level

            Dim fPriceDiff As Single = CSng(IIf(bLong, fStopLevel - fEntryValue, fEntryValue - fStopLevel))

            If mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR Then

                Dim fATR As Single = oDP.ATREx(lEntryRec, CInt(mafParamValue(2)))

                If (fATR > -1.0E+38) And (fATR < 1.0E+38) And (fATR > 0) Then
                    mafParamValue(0) = fPriceDiff / fATR

                End If

            ElseIf mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = 100 * fPriceDiff / fEntryValue

            ElseIf (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Then
                mafParamValue(0) = fPriceDiff / CSng(oDP.ProfitData.Pip)

            Else
                mafParamValue(0) = fPriceDiff

            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strProcThrowDescrip)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strProcThrowDescrip, False)

        End Try

    End Sub

    ''' <summary>
    ''' The stop stays dormant until price reaches the threshold, and after that the first bar whose
    ''' price crosses the stop ends the trade. nExitBar is the last bar the scan may reach and is
    ''' replaced only when the stop fires, together with nSigExit. Example, long in percent: entry
    ''' 100, Threshold 2 and Stop 0.5 give 102 and 100.5; a bar with high 102.3 activates the stop,
    ''' and a later bar with low 100.4 exits.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, _
     ByVal oDP As ZenveLor.CNSDPBase, _
     ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
     ByVal lEntryRec As Integer, _
      ByVal fEntryValue As Single, _
      ByVal bCloseThruStop As Boolean, _
      ByVal anLongAdvisor() As Short, _
      ByVal anShortAdvisor() As Short, _
      ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)

        Dim strProcThrowDescrip As String = String.Empty

        Try

            If lEntryRec <= 0 Then
                Exit Sub
            End If

            If (mafParamValue(2) <= 0) AndAlso (mnUnit = ZenveLor.enuPriceUnit.enuPriceUnitATR) Then
                Exit Sub
            End If

            ' When mbActive is set, the scan starts active and tests the stop from the first bar
            ' after entry without waiting for the threshold.
            tExitInfo.bActive = mbActive

            Dim aDPHigh() As Single
            Dim aDPLow() As Single

            Dim aADPHigh() As Single
            Dim aADPLow() As Single

            Dim lStopLoss As Integer
            Dim lSIndex As Integer

            ' The last bar scanned is the existing exit bar, or entry plus Maximum Bars if that is
            ' earlier; for example, entry 40, Maximum Bars 5 and exit 60 scan bars 41 to 45.
            If mafParamValue(3) > 0 Then

                If lEntryRec + mafParamValue(3) < tExitInfo.nExitBar Then
                    lStopLoss = lEntryRec + CInt(mafParamValue(3))
                Else
                    lStopLoss = tExitInfo.nExitBar
                End If

            Else
                lStopLoss = tExitInfo.nExitBar
            End If

            ' Stop hits use closes when bCloseThruStop is true, while activation uses closes when
            ' mbUseClosePrice is set, so the two tests can look at different prices.
            If bCloseThruStop Then
                aDPHigh = oDP.ArrClose()
                aDPLow = oDP.ArrClose()
            Else
                aDPHigh = oDP.ArrHigh()
                aDPLow = oDP.ArrLow()
            End If

            If mbUseClosePrice Then
                aADPHigh = oDP.ArrClose()
                aADPLow = oDP.ArrClose()
            Else
                aADPHigh = oDP.ArrHigh()
                aADPLow = oDP.ArrLow()
            End If

            Select Case mnEntryCalcOption
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow

                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If

            End Select

            ' Levels are fixed at entry, and fNextLossLevel copies the current level because this
            ' stop never trails.
            tExitInfo.fCurrentLossLevel = Me.GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue, tExitInfo.fThreshold)
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            If bLong Then

                ' Activation and the stop test are exclusive on each bar: the activating bar is
                ' not checked against the stop, so the earliest exit is the bar after activation.
                For lSIndex = lEntryRec + 1 To lStopLoss
                    If tExitInfo.bActive Then

                        If (aDPLow(lSIndex) <= tExitInfo.fCurrentLossLevel) Then
                            tExitInfo.nExitBar = lSIndex
                            tExitInfo.nSigExit = ZenveLor.enuStops.enuStopBreakEven
                            Exit For
                        End If


                    ElseIf Not tExitInfo.bActive Then
                        ' nActiveBar is recorded only on the bar where activation first happens.
                        tExitInfo.bActive = aADPHigh(lSIndex) >= tExitInfo.fThreshold

                        If tExitInfo.bActive Then
                            tExitInfo.nActiveBar = lSIndex
                        End If

                    End If

                Next

            Else

                ' The short side mirrors the long scan: it activates on a low at or below the
                ' threshold and exits on a high at or above the stop.
                For lSIndex = lEntryRec + 1 To lStopLoss
                    If tExitInfo.bActive Then

                        If (aDPHigh(lSIndex) >= tExitInfo.fCurrentLossLevel) Then

                            tExitInfo.nExitBar = lSIndex
                            tExitInfo.nSigExit = ZenveLor.enuStops.enuStopBreakEven
                            Exit For

                        End If
                    ElseIf Not tExitInfo.bActive Then

                        tExitInfo.bActive = aADPLow(lSIndex) <= tExitInfo.fThreshold

                        If tExitInfo.bActive Then
                            tExitInfo.nActiveBar = lSIndex
                        End If

                    End If

                Next

            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strProcThrowDescrip)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strProcThrowDescrip, False)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the text from the raw parameter values and the unit name; for a unit not listed,
    ''' sTemp is never assigned and the property returns Nothing, as it also does after a logged
    ''' exception.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim strProcThrowDescrip As String = String.Empty

            Try

                Dim sTemp As String
                Select Case mnUnit
                    Case ZenveLor.enuPriceUnit.enuPriceUnitPoints
                        sTemp = "Break even stop with a threshold of " & mafParamValue(0).ToString & _
                     " points, and a stop of " & mafParamValue(1).ToString & " points."

                    Case ZenveLor.enuPriceUnit.enuPriceUnitPercent
                        sTemp = "Break even stop with a threshold of " & mafParamValue(0).ToString & _
                     " percent, and a stop of " & mafParamValue(1).ToString & " percent."

                    Case ZenveLor.enuPriceUnit.enuPriceUnitATR
                        sTemp = "Break even stop with a threshold of " & mafParamValue(0).ToString & _
                     " ATR, and a stop of " & mafParamValue(1).ToString & " ATR."

                    Case ZenveLor.enuPriceUnit.enuPriceUnitPip
                        sTemp = "Break even stop with a threshold of " & mafParamValue(0).ToString & _
                     " PIP, and a stop of " & mafParamValue(1).ToString & " PIP."
                End Select

                Return sTemp

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strProcThrowDescrip)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                   ex.StackTrace & vbCrLf & vbCrLf & _
                   "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strProcThrowDescrip, False)

            End Try
        End Get
    End Property

End Class
