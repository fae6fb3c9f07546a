' Implements a trailing profit stop. The stop starts a fixed distance from the entry value and
' then follows the lows for longs or the highs for shorts, moving only in the trade's favour.
' GetStop turns the Stop parameter into a price distance according to the unit in mnUnit: points,
' percent, ATR or pips. CalculateExitEx walks bars from entry to a cap set by Maximum Bars and
' reports the first bar that touches the level. CalculateParamEx works the other way, deriving the
' Stop parameter from a given stop level. PlotEx replays the trailing rule for each trade and
' draws the levels. The public overrides only wrap the Ex methods in the exception filter, and all
' of them share mafParamValue, mnUnit, mnEntryCalcOption and mbUseClosePrice.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Class CStops_SimpleTrailingProfit : Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Simple Trailing Profit Stop", "Trailing Profit", "Trails the stop a fixed distance behind the lows (long) or highs (short) since entry.")
        ' The defaults are Stop 3, ATR Period 14 and Maximum Bars 0, and the exit and plot code
        ' treat a Maximum Bars of 0 or less as no cap.
        InitializeParameters(3, New String() {"Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {3, 14, 0})
        InitializeDisplaySettings(1, New String() {"Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sSource As String = String.Empty

            Try
                Dim sReturnString As String

                ' The unit word follows mnUnit, so a percent stop of 3 reads "<name> with a stop
                ' of 3 percent."; any unit outside the four cases gets no unit word.
                Select Case mnUnit
                    Case Is = enuPriceUnit.enuPriceUnitPoints
                        sReturnString = msName & " with a stop of " & CSng(mafParamValue(0)).ToString & " points."

                    Case Is = enuPriceUnit.enuPriceUnitPercent
                        sReturnString = msName & " with a stop of " & CSng(mafParamValue(0)).ToString & " percent."

                    Case Is = enuPriceUnit.enuPriceUnitATR 'Volatility
                        sReturnString = msName & " with a stop of " & CSng(mafParamValue(0)).ToString & " ATR."

                    Case Is = enuPriceUnit.enuPriceUnitPip
                        sReturnString = msName & " with a stop of " & CSng(mafParamValue(0)).ToString & " PIPs."

                    Case Else
                        sReturnString = msName & " with a stop of " & CSng(mafParamValue(0)).ToString & "."

                End Select
                Return sReturnString

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' This returns the distance from the entry value to the stop level, signed so that a stop on
    ''' the protective side is positive: a long at 100 with a stop of 97 gives 3, and a short at 100
    ''' with a stop of 103 gives 3.
    ''' </summary>
    Private Function GetCushion(ByVal lEntry As Integer, ByVal lEnd As Integer, ByRef fEntryValue As Single, ByVal fStopLevel As Single, ByVal bLong As Boolean) As Single
        Return CType(IIf(bLong, fEntryValue - fStopLevel, fStopLevel - fEntryValue), Single)

    End Function

    ''' <summary>
    ''' This converts a Stop parameter into a price distance. In percent, an entry of 50 and a value
    ''' of 3 give 1.5. In ATR, the ATR is taken at the bar before entry over the ATR Period, so a
    ''' value of 2 with an ATR of 1.25 gives 2.5. In pips the value is multiplied by the pip size,
    ''' and in points it is returned unchanged.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal fValue As Single) As Single

        Dim fStop As Single
        Dim fATR As Single

        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            fATR = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
            If (fATR > BAD_LOW_VALUE) And (fATR < BAD_HIGH_VALUE) And (fATR > 0) Then
                fStop = fValue * fATR
            Else
                ' If the ATR is at or beyond the BAD_LOW_VALUE/BAD_HIGH_VALUE bounds, or not above zero, the
                ' distance falls back to 1% of the entry value.
                fStop = fEntryValue * 0.01!
            End If
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fStop = fEntryValue * fValue / 100
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
            fStop = fValue * CSng(oDP.ProfitData.Pip)
        Else
            fStop = fValue
        End If

        Return fStop

    End Function

    Public Overloads Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sSource As String = String.Empty

        Try
            CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub

    Public Overloads Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sSource As String = String.Empty

        Try
            CalculateParamEx(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, bLong)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub


    Public Overloads Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sSource As String = String.Empty

        Try
            ' Both direction overrides are False, so each trade's own direction decides which side
            ' of price the stop is drawn on.
            PlotEx(oDP, oSignals, oIndicators, oPlot, anLongAdvisor, anShortAdvisor, False, False)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub

    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sSource As String = String.Empty

            Try
                ' Only the Stop parameter (index 0) is reported as adjustable; ATR Period and
                ' Maximum Bars are not.
                Return (nParamIndex = 0)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

            End Try
        End Get
    End Property

    Public Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sSource As String = String.Empty

        Try
            Dim afHighData As Single()
            Dim afLowData As Single()
            Dim fStopAmt As Single
            Dim fNewLossLevel As Single
            Dim lRec As Integer
            Dim lEndRec As Integer
            Dim afStopLowData As Single()
            Dim afStopHighData As Single()

            ' The entry record must be at least 1 because the entry-value options and the ATR read
            ' record lEntryRec - 1.
            If lEntryRec <= 0 Then
                Exit Sub
            End If

            ' With ATR units, a non-positive ATR Period exits before bActive is set, leaving the
            ' stop inactive.
            If (mafParamValue(1) <= 0) AndAlso (mnUnit = enuPriceUnit.enuPriceUnitATR) Then
                Exit Sub
            End If

            ' Once past the guards the stop counts as active even if no bar ever touches it.
            tExitInfo.bActive = True
            '--------------------------------------------------------------------------------------------
            '   Update the stop level for each bar from the entry bar to the last exit bar.

            If mafParamValue(2) > 0 Then
                ' For example, an entry at 100 with Maximum Bars 10 and an exit bar of 130 scans
                ' to 110; with an exit bar of 105 it scans to 105. When the cap shortens the scan
                ' and nothing is hit, nExitBar keeps the caller's value.
                If (lEntryRec + mafParamValue(2)) < tExitInfo.nExitBar Then
                    lEndRec = CInt(lEntryRec + mafParamValue(2))
                Else
                    lEndRec = CInt(tExitInfo.nExitBar)
                End If
            Else
                lEndRec = CInt(tExitInfo.nExitBar)
            End If

            ' When bCloseThruStop is set, the hit test uses closes on both sides instead of the
            ' bar's high or low.
            If bCloseThruStop Then
                afStopHighData = oDP.ArrClose()
                afStopLowData = oDP.ArrClose()
            Else
                afStopHighData = oDP.ArrHigh()
                afStopLowData = oDP.ArrLow()
            End If

            ' This choice is independent of the hit test: it decides whether the trailing level
            ' follows closes or the lows and highs.
            If mbUseClosePrice Then
                afHighData = oDP.ArrClose()
                afLowData = oDP.ArrClose()
            Else
                afHighData = oDP.ArrHigh()
                afLowData = oDP.ArrLow()
            End If

            ' Open uses the entry bar itself, while Close and the high/low option use the bar
            ' before entry: its low for longs and its high for shorts.
            Select Case mnEntryCalcOption
                ' enuEntry keeps the entry value the caller passed in.
                Case INSStops.enuEntryCalcOptions.enuEntry
                    'Assume fEntry is already set

                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)

                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)

                Case Else 'enuEntryCalcOptions.HighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If

            End Select

            '--------------------------------------------------------------------------------------------
            '   Calculate current stop level and move to the next bar.
            fStopAmt = GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(0))

            ' The distance is computed once from the entry value and stays fixed for the whole
            ' trade; only the level it is measured from moves.
            If bLong Then
                fNewLossLevel = fEntryValue - fStopAmt
                ' The starting level is rounded to the tick size, and current and next begin
                ' equal, so the first bar is tested against the entry-based level.
                tExitInfo.fCurrentLossLevel = RoundLevel(fNewLossLevel, oDP.TickSize())
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

                ' Each pass first promotes the next level to current, so a level raised from bar k
                ' first applies at bar k+1 and a bar can never be stopped by the level it just
                ' raised.
                For lRec = lEntryRec To lEndRec
                    '--------------------------------------------------------------------------------------------
                    'Has the stop has been hit?
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                    ' A touch counts as a hit. Trace with entry 100 and 3 points: the level is 97.
                    ' An entry-bar low of 99 does not hit, and 96 is not above 97. A next low of
                    ' 102 does not hit and raises the next level to 99. A following low of 98.5 is
                    ' at or below 99, so that bar becomes the exit.
                    If afStopLowData(lRec) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                        Exit For
                    End If

                    '--------------------------------------------------------------------------------------------
                    'Update the stop level for the next bar
                    fNewLossLevel = CSng(afLowData(lRec) - fStopAmt)
                    ' The level only ratchets upward; a lower candidate is ignored, so the stop
                    ' never loosens.
                    If fNewLossLevel > tExitInfo.fCurrentLossLevel Then
                        tExitInfo.fNextLossLevel = RoundLevel(fNewLossLevel, oDP.TickSize())
                    End If
                Next lRec
            Else
                ' For shorts the level starts above entry, a high at or above it is a hit, and it
                ' only moves downward by the same one-bar lag.
                fNewLossLevel = fEntryValue + fStopAmt
                tExitInfo.fCurrentLossLevel = RoundLevel(fNewLossLevel, oDP.TickSize())
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

                For lRec = lEntryRec To lEndRec
                    '--------------------------------------------------------------------------------------------
                    'Has the stop has been hit?
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                    If afStopHighData(lRec) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                        Exit For
                    End If
                    '--------------------------------------------------------------------------------------------
                    'Update the stop level
                    fNewLossLevel = CSng(afHighData(lRec) + fStopAmt)
                    If fNewLossLevel < tExitInfo.fCurrentLossLevel Then
                        tExitInfo.fNextLossLevel = RoundLevel(fNewLossLevel, oDP.TickSize())
                    End If
                Next lRec
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub

    ''' <summary>
    ''' This inverts GetStop by writing the Stop parameter from a given stop level. A long at 100
    ''' with a level of 97 gives a cushion of 3, which is 3 in points, 3 in percent, or 2 when the
    ''' ATR is 1.5. The new value stays in mafParamValue(0) and is what later GetStop calls use.
    ''' </summary>
    Public Sub CalculateParamEx(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sSource As String = String.Empty

        Try
            Dim fCushion As Single
            Dim fATR As Single

            If lEntryRec <= 0 Then
                Exit Sub
            End If
            If (mafParamValue(1) <= 0) AndAlso (mnUnit = enuPriceUnit.enuPriceUnitATR) Then
                Exit Sub
            End If

            ' The entry value is chosen the same way as in CalculateExitEx, so the derived
            ' parameter reproduces the same distance when the exit is calculated.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    'Assume fEntry is already set

                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)

                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)

                Case Else 'enuEntryCalcOptions.HighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If

            End Select

            If bLong Then
                fCushion = GetCushion(lEntryRec, lEndRec, fEntryValue, fStopLevel, bLong)
            Else
                fCushion = GetCushion(lEntryRec, lEndRec, fEntryValue, fStopLevel, bLong)
            End If

            ' The ATR comes from the same bar and period as in GetStop; when it is invalid, the
            ' Stop parameter is left as it was.
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                fATR = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                If (fATR > BAD_LOW_VALUE) And (fATR < BAD_HIGH_VALUE) And (fATR > 0) Then
                    mafParamValue(0) = fCushion / fATR
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = 100 * fCushion / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
                mafParamValue(0) = fCushion / CSng(oDP.ProfitData.Pip)
            Else
                mafParamValue(0) = fCushion
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub

    ''' <summary>
    ''' bAlwaysAbove forces the short rule, which keeps the line above price, and bAlwaysBelow
    ''' forces the long rule; with both set, the long rule wins because it is applied last.
    ''' </summary>
    Public Sub PlotEx(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal bAlwaysAbove As Boolean, ByVal bAlwaysBelow As Boolean)
        Dim sSource As String = String.Empty

        Try
            Dim afHighData As Single()
            Dim afLowData As Single()
            Dim afStopLevel As Single()
            Dim fNewLossLevel As Single
            Dim fStopPriceAmt As Single

            Dim afPolyLineArr1()() As Single
            Dim afPolyLineArr2()() As Single
            Dim anArrIndex() As Integer
            Dim anPointStyle() As Short

            Dim bLong As Boolean
            Dim bTradeSignal As Boolean
            Dim lEntryPrice As Single
            Dim lRec As Integer
            Dim lEntryRec As Integer
            Dim lExitRec As Integer
            Dim lLastExitRec As Integer
            Dim lExitID As Integer
            Dim nPolyLineArrSize As Integer

            If oDP.NumRec <= 0 Then Exit Sub

            If (mafParamValue(1) <= 0) AndAlso (mnUnit = enuPriceUnit.enuPriceUnitATR) Then Exit Sub

            If mbUseClosePrice Then
                afHighData = oDP.ArrClose()
                afLowData = oDP.ArrClose()
            Else
                afHighData = oDP.ArrHigh()
                afLowData = oDP.ArrLow()
            End If

            ' There is one slot per record. Only records inside a trade's entry-to-exit range are
            ' filled, and only those ranges are drawn.
            ReDim afStopLevel(oDP.NumRec - 1)

            bTradeSignal = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lExitID, lLastExitRec, lEntryPrice, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bTradeSignal And lEntryRec = 0 Then bTradeSignal = oSignals.GetNextTrade(lExitID, lEntryRec, lExitRec, lExitID, lLastExitRec, lEntryPrice, bLong)

            If bAlwaysAbove Then bLong = False
            If bAlwaysBelow Then bLong = True

            ' The walk ends when there are no more trades or a trade enters at record 0, where
            ' there is no prior bar to read.
            Do While bTradeSignal AndAlso (lEntryRec > 0)

                ' Maximum Bars shortens only the plotted segment here, in the same way it caps the
                ' scan in CalculateExitEx.
                If mafParamValue(2) > 0 Then
                    If lExitRec > (lEntryRec + mafParamValue(2)) Then
                        lExitRec = CInt(lEntryRec + mafParamValue(2))
                    End If
                End If

                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        'Assume fEntry is already set

                    Case INSStops.enuEntryCalcOptions.enuOpen
                        lEntryPrice = oDP.Open(lEntryRec)

                    Case INSStops.enuEntryCalcOptions.enuClose
                        lEntryPrice = oDP.Close(lEntryRec - 1)

                    Case Else 'enuEntryCalcOptions.HighLow
                        If bLong Then
                            lEntryPrice = oDP.Low(lEntryRec - 1)
                        Else
                            lEntryPrice = oDP.High(lEntryRec - 1)
                        End If

                End Select

                fStopPriceAmt = GetStop(oDP, lEntryRec, lEntryPrice, mafParamValue(0))

                fNewLossLevel = CSng(IIf(bLong, _
                                         lEntryPrice + GetStop(oDP, lEntryRec, lEntryPrice, mafParamValue(0)), _
                                         lEntryPrice - GetStop(oDP, lEntryRec, lEntryPrice, mafParamValue(0))))

                ' As in CalculateExitEx, the first level sits the fixed distance below entry for
                ' longs and above it for shorts.
                If bLong Then
                    fNewLossLevel = lEntryPrice - fStopPriceAmt
                Else
                    fNewLossLevel = lEntryPrice + fStopPriceAmt
                End If

                Dim fStopLevel As Single = RoundLevel(fNewLossLevel, oDP.TickSize())
                afStopLevel(lEntryRec) = fStopLevel
                ' Each bar is given the level in force before that bar's update, reproducing the
                ' one-bar lag of the exit calculation. The line runs to the signal's exit record
                ' even after a touch.
                For lRec = lEntryRec To lExitRec
                    afStopLevel(lRec) = fStopLevel
                    fNewLossLevel = RoundLevel(CSng(IIf(bLong, _
                                                        afLowData(lRec) - fStopPriceAmt, _
                                                        afHighData(lRec) + fStopPriceAmt)), _
                                               oDP.TickSize())

                    ' The level ratchets only in the trade's favour, upward for longs and downward
                    ' for shorts, after the candidate has been rounded to the tick size.
                    If (bLong And (fNewLossLevel > fStopLevel)) Or (Not bLong And (fNewLossLevel < fStopLevel)) Then
                        fStopLevel = fNewLossLevel
                    End If
                Next lRec

                ' Each trade's entry-to-exit levels are handed to PlotPolyLine along with the
                ' shared polyline arrays and count, and all of them are drawn together after the
                ' loop.
                PlotPolyLine(lEntryRec, lExitRec, afStopLevel, 0, afPolyLineArr1, afPolyLineArr2, anArrIndex, anPointStyle, nPolyLineArrSize)

                ' The search resumes from the current exit ID, so trades are visited in order.
                bTradeSignal = oSignals.GetNextTrade(lExitID, lEntryRec, lExitRec, lExitID, lLastExitRec, lEntryPrice, bLong)

                If bAlwaysAbove Then bLong = False
                If bAlwaysBelow Then bLong = True
            Loop

            ' All segments are drawn in one call across the full record range, using the stop's
            ' configured color, style and width.
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afPolyLineArr1, afPolyLineArr2, anArrIndex, anPointStyle, nPolyLineArrSize, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub

End Class
