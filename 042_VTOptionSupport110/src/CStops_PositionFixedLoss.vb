' Computes a whole-position fixed loss stop. The allowed loss, taken from margin percent, points,
' ATR or pips, is subtracted from the position's value at entry, and the resulting position value
' is turned into an underlying price that serves as the stop level. CalculateExit and Plot each
' copy their position arrays into a list and pass them to CalculateExitEx. CalculateExitEx walks
' the bars from entry to the last allowed bar, records each bar's level in a caller-owned array
' and reports the first bar whose range touches it. Plot repeats this for every trade and draws
' the joined segments, while CalculateParam runs the conversion the other way, turning a stop
' price back into the Stop parameter.
Imports ZenveLor
Imports VTStops110
Imports VelnoMex

''' <summary>
''' Only the first parameter, Stop, can be tuned; ATR Period is read only in ATR units, and Maximum
''' Bars caps the bar walk when it is positive.
''' </summary>
Public Class CStops_PositionFixedLoss
    Inherits CStopBase

    Public Sub New()
        InitializeDescription("Position Fixed Loss Stop", "PosFixedLoss", "Exits when the value of the whole position has fallen a fixed amount below its value at entry; the level is the underlying price at which that happens.")
        ' Three parameters with defaults 50, 14 and 0: index 0 is the stop size in the chosen
        ' unit, index 1 the ATR period, and index 2 a bar cap where 0 means no cap.
        InitializeParameters(3, New String() {"Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {50, 14, 0})
        InitializeDisplaySettings(1, New String() {"Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' A unit with no case here, including none, gives the amount with no suffix.
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        Summary = "Position Fixed Loss Stop with a stop of " & mafParamValue(0).ToString() & " points."

                    Case enuPriceUnit.enuPriceUnitPercent
                        Summary = "Position Fixed Loss Stop with a stop of " & mafParamValue(0).ToString() & " percent."

                    Case enuPriceUnit.enuPriceUnitATR
                        Summary = "Position Fixed Loss Stop with a stop of " & mafParamValue(0).ToString() & " ATR."

                    Case enuPriceUnit.enuPriceUnitPip
                        Summary = "Position Fixed Loss Stop with a stop of " & mafParamValue(0).ToString() & " PIP."

                    Case Else
                        Summary = "Position Fixed Loss Stop with a stop of " & mafParamValue(0).ToString() & "."

                End Select
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only the stop size is adjustable; the ATR period and the bar cap stay fixed.
                If nParamIndex = 0 Then
                    ParamAdjustable = True
                Else
                    ParamAdjustable = False
                End If
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PositionBased() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PositionBased = True ' Is Position Based?
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty

        Dim afStopLevels() As Single
        Dim colPositions As List(Of CPositionInfo)

        Try
            ' One slot per record, so CalculateExitEx can write levels by record index; only
            ' tExitInfo goes back to the caller.
            ReDim afStopLevels(oDP.NumRec - 1)

            ' With no positions the list stays Nothing, and CalculateExitEx returns after marking
            ' the exit active, leaving the exit bar as it was passed in.
            If Not aoPositions Is Nothing Then
                colPositions = New List(Of CPositionInfo)
                For Each oPos As CPositionInfo In aoPositions
                    colPositions.Add(oPos)
                Next
            End If

            CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, colPositions, tExitInfo, afStopLevels)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty

        Dim afStopLevels() As Single
        Dim aafLineX()() As Single
        Dim aafLineY()() As Single
        Dim anLinePoints() As Integer
        Dim anLineFlags() As Short
        Dim apoPositions() As CPositionInfo
        Dim bLong As Boolean
        Dim bFound As Boolean
        Dim fInitStop As Single
        Dim nEntryBar As Integer
        Dim nLineCount As Integer
        Dim nNextEntryBar As Integer
        Dim nNextExitBar As Integer
        Dim nStopType As Integer
        Dim colPositions As List(Of CPositionInfo)

        Try
            ' Shared by all trades; each trade writes only its own bars, from entry up to its exit
            ' or cap.
            ReDim afStopLevels(oDP.NumRec - 1)

            bFound = oSignals.GetNextTrade(0, nEntryBar, nNextExitBar, nNextEntryBar, nStopType, fInitStop, bLong, apoPositions)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bFound And nEntryBar = 0 Then bFound = oSignals.GetNextTrade(nNextEntryBar, nEntryBar, nNextExitBar, nNextEntryBar, nStopType, fInitStop, bLong, apoPositions)
            Do While bFound And (nEntryBar > 0)
                Dim tExitInfo As INSStops.TypeExitInfo

                ' Seeding nExitBar with the trade's exit bar bounds the stop walk to that trade.
                tExitInfo = New INSStops.TypeExitInfo() With {
                    .nExitBar = nNextExitBar
                }

                ' A trade without positions must not take the previous trade's.
                colPositions = Nothing
                If Not apoPositions Is Nothing Then
                    colPositions = New List(Of CPositionInfo)
                    For Each oPos As CPositionInfo In apoPositions
                        colPositions.Add(oPos)
                    Next
                End If

                CalculateExitEx(bLong, oDP, oIndicators, nEntryBar, fInitStop, False, anLongAdvisor, anShortAdvisor, colPositions, tExitInfo, afStopLevels)

                ' The line arrays and count are carried from trade to trade and drawn together
                ' after the loop.
                modPlotting.PlotPolyLine(nEntryBar, nNextExitBar, afStopLevels, 0, aafLineX, aafLineY, anLinePoints, anLineFlags, nLineCount)

                ' Resumes the search from the next entry bar that the previous call reported.
                bFound = oSignals.GetNextTrade(nNextEntryBar, nEntryBar, nNextExitBar, nNextEntryBar, nStopType, fInitStop, bLong, apoPositions)
            Loop

            modPlotting.PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, aafLineX, aafLineY, anLinePoints, anLineFlags, nLineCount, manLineColor, manLineStyle, manLineWidth)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal colPositions As List(Of CPositionInfo), ByRef tExitInfo As INSStops.TypeExitInfo, ByRef afStopLevels() As Single)
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim bDirection As Boolean
        Dim bHasLegacyStocks As Boolean
        Dim dtExpirationDate As DateTime
        Dim fPositionStopDistance As Double
        Dim fStopLevel As Single
        Dim lLast As Integer
        Dim lRec As Integer
        Dim lC As Integer

        ' Set before any guard, so every early return still leaves the exit active, with the
        ' incoming loss levels untouched.
        tExitInfo.bActive = True

        If colPositions Is Nothing Then
            Exit Sub
        End If

        If colPositions.Count <= 0 Then
            Exit Sub
        End If

        ' An entry at record 0 is refused because the level is priced from the bar before entry.
        If lEntryRec <= 0 Then
            Exit Sub
        End If

        If oDP Is Nothing Then
            Exit Sub
        End If

        If oDP.Close(lEntryRec - 1) < 0 Then
            Exit Sub
        End If

        ' In ATR units, a period below one leaves no ATR to scale, so nothing is computed.
        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            If CInt(mafParamValue(1)) <= 0 Then
                Exit Sub
            End If
        End If

        ' Example: entry 100, Maximum Bars 20 and exit bar 150 give lLast 120; with exit bar 110,
        ' or with Maximum Bars 0, lLast is the exit bar.
        If mafParamValue(2) > 0 Then
            If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then
                lLast = lEntryRec + CInt(mafParamValue(2))
            Else
                lLast = tExitInfo.nExitBar
            End If
        Else
            lLast = tExitInfo.nExitBar
        End If

        ' Closing through the stop tests the close on both sides instead of the bar's high and
        ' low.
        If bCloseThruStop Then
            afHigh = oDP.ArrClose()
            afLow = oDP.ArrClose()
        Else
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()
        End If

        ' Starts one day past the last record, so that without options no bar is cut off. It then
        ' drops to the earliest option expiration, and the walk stops before the first bar dated
        ' on or after it.
        dtExpirationDate = oDP.Date(oDP.NumRec - 1).AddDays(1)
        For lC = 0 To colPositions.Count - 1
            If colPositions(lC).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                If colPositions(lC).Contract.ExpirationDate < dtExpirationDate Then
                    dtExpirationDate = colPositions(lC).Contract.ExpirationDate
                End If
            End If
        Next

        ' Despite its name, this holds the position's value at entry.
        fPositionStopDistance = CTradeStats.PositionValueAtEntry(colPositions)

        Dim fOffset As Single

        ' fOffset is the position value at which the stop fires, that is, the entry value minus
        ' the allowed loss: for example 5000 - 1000 = 4000.
        fOffset = CSng(fPositionStopDistance - CalculateOffset(colPositions, oDP, lEntryRec))
        ' Values within 0.001 of zero are pushed out to 0.001 with their sign kept; an exact 0
        ' becomes +0.001.
        If Math.Abs(fOffset) <= 0.001F Then
            fOffset = 0.001F * modUtility.TIIf(fOffset < 0, -1.0F, 1.0F)
        End If

        ' Once true, the flag stays true, so it ends true when any position is an option and false
        ' only when none is.
        For lC = 0 To colPositions.Count - 1
            If bHasLegacyStocks = False AndAlso colPositions(lC).SymbolType <> enuSymbolType.enuSymbolTypeOption Then
                bHasLegacyStocks = False
            Else
                bHasLegacyStocks = True
            End If
        Next

        ' The level is priced from the bar before entry with that bar's close, except when entry
        ' is on the last record, where the entry bar is used. PositionValueToPrice also sets
        ' bDirection: true means the low must fall to the level, false means the high must rise to
        ' it.
        If lEntryRec = oDP.NumRec - 1 Then
            If Not VelnoMex.modOptionsUtils.PositionValueToPrice(fOffset, colPositions, oDP, lEntryRec, oDP.Close(lEntryRec), True, fStopLevel, bDirection) Then
                Exit Sub
            End If
        Else
            If Not VelnoMex.modOptionsUtils.PositionValueToPrice(fOffset, colPositions, oDP, lEntryRec - 1, oDP.Close(lEntryRec - 1), True, fStopLevel, bDirection) Then
                Exit Sub
            End If
        End If

        ' Snapped to the tick grid; the next and current levels start equal, so the entry bar is
        ' tested against this level.
        fStopLevel = RoundLevel(fStopLevel, oDP.TickSize)
        tExitInfo.fNextLossLevel = fStopLevel
        tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

        ' The range includes lLast, so the exit or capped bar itself is tested.
        For lRec = lEntryRec To lLast
            If oDP.Date(lRec) >= dtExpirationDate Then
                Exit Sub
            End If

            ' The level from the previous bar's recalculation applies to this bar, so any change
            ' takes effect one bar later.
            tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
            afStopLevels(lRec) = tExitInfo.fCurrentLossLevel
            If tExitInfo.bActive Then
                If bDirection Then
                    ' On a touch, this bar becomes the exit and the walk ends; with no touch
                    ' through lLast, nExitBar keeps its incoming value.
                    If afLow(lRec) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.bDirection = bDirection
                        tExitInfo.nSigExit = enuStops.enuStopPositionFixedLoss
                        Exit Sub
                    End If
                Else
                    If afHigh(lRec) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.bDirection = bDirection
                        tExitInfo.nSigExit = enuStops.enuStopPositionFixedLoss
                        Exit Sub
                    End If
                End If
            End If

            ' With options present, the target value is re-priced at this record, passing the last
            ' level as the price argument. Without options, fStopLevel keeps its entry value and
            ' the line stays flat.
            If bHasLegacyStocks Then
                If Not VelnoMex.modOptionsUtils.PositionValueToPrice(fOffset, colPositions, oDP, lRec, tExitInfo.fNextLossLevel, True, fStopLevel, bDirection) Then
                    Exit Sub
                End If

                fStopLevel = RoundLevel(fStopLevel, oDP.TickSize)
                tExitInfo.fCurrentLossLevel = fStopLevel
            End If
            tExitInfo.fNextLossLevel = fStopLevel
            tExitInfo.bDirection = bDirection
        Next
    End Sub

    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeInfo As String = String.Empty

        Dim fOffset As Single
        Dim dblPositionValue As Double
        Dim colPositions As List(Of CPositionInfo)
        Dim oPos As CPositionInfo

        Try
            If lEntryRec <= 0 Then Exit Sub
            If aoPositions Is Nothing Then Exit Sub

            colPositions = New List(Of CPositionInfo)
            For Each oPos In aoPositions
                colPositions.Add(oPos)
            Next

            ' Values the position on the end record's date with the underlying at fStopLevel; the
            ' gap to the entry value is the loss that price implies.
            dblPositionValue = VelnoMex.CTradeStats.PositionValue(colPositions, oDP, oDP.Date(lEndRec), oDP.Date(lEndRec), fStopLevel)
            fOffset = CSng(VelnoMex.CTradeStats.PositionValueAtEntry(colPositions) - dblPositionValue)

            ' Converts that loss into the current unit and overwrites the Stop parameter, the
            ' inverse of CalculateOffset.
            mafParamValue(0) = CalculateParamFromOffset(colPositions, oDP, lEntryRec, fOffset)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Function CalculateOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer) As Single
        Dim fAtr As Single
        Dim fOffset As Single

        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent
                ' Percent of the position's margin: margin 2000 with Stop 50 gives 2000 × 50 ×
                ' 0.01 = 1000.
                fOffset = CSng(VelnoMex.CTradeStats.Margin(colPositions, 1.0F) * mafParamValue(0) * 0.01)

            Case enuPriceUnit.enuPriceUnitPoints
                ' Points are taken as a raw position-value amount.
                fOffset = mafParamValue(0)

            Case enuPriceUnit.enuPriceUnitATR
                ' ATR is read at the bar before entry over ATR Period, so for example ATR 2.5 ×
                ' Stop 3 = 7.5.
                fAtr = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                fOffset = CSng(fAtr * mafParamValue(0))

            Case enuPriceUnit.enuPriceUnitPip
                ' Outside forex, pips fall back to the raw amount.
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    fOffset = CSng(oDP.ProfitData.Pip * mafParamValue(0))
                Else
                    fOffset = mafParamValue(0)
                End If

            Case enuPriceUnit.enuPriceUnitNone
                fOffset = 0
        End Select

        ' Any unit not listed leaves fOffset at 0, the same as None.
        CalculateOffset = fOffset
    End Function

    Private Function CalculateParamFromOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fOffset As Single) As Single
        Dim dblPositionMargin As Double
        Dim fAtr As Single

        ' A unit with no case here ends the function without a Return, giving the Single default
        ' of 0.
        Select Case mnUnit
            ' Inverse of the margin percent: offset 1000 on margin 2000 gives 50; a zero margin
            ' keeps the current Stop.
            Case enuPriceUnit.enuPriceUnitPercent
                dblPositionMargin = VelnoMex.CTradeStats.Margin(colPositions, 1.0F)
                If dblPositionMargin <> 0.0 Then
                    Return CSng(fOffset * 100.0F / dblPositionMargin)
                Else
                    Return mafParamValue(0)
                End If

            Case enuPriceUnit.enuPriceUnitPoints
                Return fOffset

            Case enuPriceUnit.enuPriceUnitATR
                fAtr = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                ' Divides only by a finite, positive ATR; otherwise the current Stop is kept.
                If fAtr > -1.0E+38 And fAtr < 1.0E+38 And fAtr > 0.0F Then
                    Return fOffset / fAtr
                Else
                    Return mafParamValue(0)
                End If

            Case enuPriceUnit.enuPriceUnitPip
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    Return fOffset / CSng(oDP.ProfitData.Pip)
                Else
                    Return fOffset
                End If

            Case enuPriceUnit.enuPriceUnitNone
                Return 0

        End Select
    End Function

End Class
