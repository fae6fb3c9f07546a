' Implements a trailing stop on the value of a whole multi-leg position rather than on a single
' price. Until the position has gained a threshold amount the stop only watches for activation;
' after that it keeps a stop value an offset below the best position value seen and exits when
' price crosses that level. CalculateExit and Plot both copy the positions array into a list and
' pass it to CalculateExitEx, which fills a per-bar stop-level array and the exit record.
' CalculateOffset turns the Threshold and Stop parameters into money offsets for the current unit,
' and CalculateParamFromOffset reverses that for CalculateThreshold and CalculateParam. Every
' method reads the shared mafParamValue and mnUnit fields.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Public Class CStops_PositionTrailingProfit
    Inherits CStopBase

    Public Sub New()
        InitializeDescription("Position Trailing Profit Stop", "PosTrailing", "Once the value of the whole position has gained the threshold, trails the stop the stop amount below the highest position value since.")
        ' Parameter slots are fixed by index: 0 Threshold, 1 Stop, 2 ATR period (read only for ATR
        ' units), 3 Maximum Bars (0 means no cap). Their defaults are 50, 25, 14 and 0.
        InitializeParameters(4, New String() {"Threshold", "Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {50, 25, 14, 0})
        InitializeDisplaySettings(1, New String() {"Stop"})
        ' The default unit is percent, so by default Threshold and Stop are percentages of
        ' position margin (see CalculateOffset).
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, True, INSStops.enuEntryCalcOptions.enuEntry, True)
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sPriceUnit As String, sArg1 As String, sArg2 As String

                ' Any unit not listed gets no suffix, so the summary shows bare numbers.
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        sPriceUnit = " points"

                    Case enuPriceUnit.enuPriceUnitPercent
                        sPriceUnit = " percent"

                    Case enuPriceUnit.enuPriceUnitATR
                        sPriceUnit = " ATR"

                    Case enuPriceUnit.enuPriceUnitPip
                        sPriceUnit = " PIP"

                    Case Else
                        sPriceUnit = String.Empty
                End Select

                sArg1 = mafParamValue(0).ToString
                sArg2 = mafParamValue(1).ToString

                ' Only Threshold and Stop appear in the summary; ATR period and Maximum Bars are
                ' left out.
                Return "Position Trailing Profit Stop with a threshold of " & sArg1 & sPriceUnit & ", and a stop of " & sArg2 & sPriceUnit & "."
            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' After logging, the Get ends without a Return, so the property yields Nothing.
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides ReadOnly Property PositionBased() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Marks this stop as working on position value, which is why every calculation
                ' path needs the positions collection.
                Return True
            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only parameter 0 (Threshold) reports as adjustable; every other index returns
                ' False.
                Return nParamIndex = 0
            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Sub CalculateExit( _
                                              ByVal bLong As Boolean, _
                                              ByVal oDP As CNSDPBase, _
                                              ByVal oIndicators As CIndicatorLibBase, _
                                              ByVal lEntryRec As Integer, _
                                              ByVal fEntryValue As Single, _
                                              ByVal bCloseThruStop As Boolean, _
                                              ByVal anLongAdvisor() As Short, _
                                              ByVal anShortAdvisor() As Short, _
                                              ByVal aoPositions() As CPositionInfo, _
                                              ByRef tExitInfo As INSStops.TypeExitInfo _
                                              )

        Dim sNativeInfo As String = String.Empty

        Try
            Dim afStopLevels() As Single
            ' One slot per data record. CalculateExitEx writes into it, but this caller only needs
            ' tExitInfo, so the levels are discarded.
            ReDim afStopLevels(oDP.NumRec - 1)
            Dim colPositions As List(Of CPositionInfo) = Nothing

            ' A Nothing array stays a Nothing list, and CalculateExitEx then returns at once
            ' without touching tExitInfo.
            If Not aoPositions Is Nothing Then
                colPositions = New List(Of CPositionInfo)
                For Each oPositionInfo As CPositionInfo In aoPositions
                    colPositions.Add(oPositionInfo)
                Next oPositionInfo
            End If

            CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, colPositions, tExitInfo, afStopLevels)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub Plot( _
                                ByVal oDP As CNSDPBase, _
                                ByVal oSignals As CSignalsBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByVal oPlot As CSystemPlotBase, _
                                ByVal anLongAdvisor() As Short, _
                                ByVal anShortAdvisor() As Short _
                                )
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afStopLevels() As Single
            ' One array is shared by every trade in the loop; each trade overwrites only its own
            ' bar range before that range is drawn.
            ReDim afStopLevels(oDP.NumRec - 1)

            Dim afXs()() As Single = Nothing
            Dim afYs()() As Single = Nothing
            Dim alColors() As Integer = Nothing
            Dim aafStyles() As Short = Nothing
            Dim bNewSignal As Boolean, bSuccess As Boolean, bPriceActivated As Boolean
            Dim lEntryBar As Integer, lExitBar As Integer, lBarEval As Integer, lSignalCookie As Integer, lPlotMode As Integer
            Dim fEntryPrice As Single
            Dim aoStopInfo() As CPositionInfo = Nothing
            bSuccess = oSignals.GetNextTrade(0, lEntryBar, lExitBar, lSignalCookie, lBarEval, fEntryPrice, bPriceActivated, aoStopInfo)

            ' A trade reported at entry bar 0 is skipped, because CalculateExitEx cannot use the
            ' bar before entry.
            If bSuccess And lEntryBar = 0 Then bSuccess = oSignals.GetNextTrade(lSignalCookie, lEntryBar, lExitBar, lSignalCookie, lBarEval, fEntryPrice, bPriceActivated, aoStopInfo)
            ' The walk stops at the first failed lookup or at an entry bar of 0 or less;
            ' lSignalCookie carries the position from one call to the next.
            While bSuccess And lEntryBar > 0
                Dim tFSInfoActive As INSStops.TypeExitInfo

                ' A fresh record per trade, seeded only with the exit bar, so CalculateExitEx caps
                ' its bar loop at this trade's exit.
                tFSInfoActive = New INSStops.TypeExitInfo
                tFSInfoActive.nExitBar = lExitBar

                Dim colPositions As List(Of CPositionInfo) = Nothing
                If Not aoStopInfo Is Nothing Then
                    colPositions = New List(Of CPositionInfo)
                    For Each oPositionInfo As CPositionInfo In aoStopInfo
                        colPositions.Add(oPositionInfo)
                    Next oPositionInfo
                End If

                CalculateExitEx(bPriceActivated, oDP, oIndicators, lEntryBar, fEntryPrice, False, anLongAdvisor, anShortAdvisor, colPositions, tFSInfoActive, afStopLevels)
                ' If the stop was never activated, nActiveBar stays 0, so the whole trade is drawn
                ' as the pre-activation segment and the second segment is empty.
                If tFSInfoActive.nActiveBar = 0 Then tFSInfoActive.nActiveBar = lExitBar

                ' Bars from entry to activation are drawn with style argument 1, and the activated
                ' span from there to exit with argument 0.
                PlotPolyLine(lEntryBar, tFSInfoActive.nActiveBar, afStopLevels, 1, afXs, afYs, alColors, aafStyles, lPlotMode)
                PlotPolyLine(tFSInfoActive.nActiveBar, lExitBar, afStopLevels, 0, afXs, afYs, alColors, aafStyles, lPlotMode)

                bSuccess = oSignals.GetNextTrade(lSignalCookie, lEntryBar, lExitBar, lSignalCookie, lBarEval, fEntryPrice, bPriceActivated, aoStopInfo)
            End While

            ' All segments gathered over every trade are sent to the plot in one call, covering
            ' the full record range.
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afXs, afYs, alColors, aafStyles, lPlotMode, manLineColor, manLineStyle, manLineWidth)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the position-value trailing stop bar by bar. It fills afStopLevels and tExitInfo
    ''' (threshold price, activation bar, current and next loss levels, and the exit bar and signal
    ''' if hit). The direction bLong1 is set by PositionValueToPrice rather than taken from bLong.
    ''' If any value-to-price conversion fails, the method returns early and keeps whatever has been
    ''' written so far.
    ''' </summary>
    Private Sub CalculateExitEx( _
                                              ByVal bLong As Boolean, _
                                              ByVal oDP As CNSDPBase, _
                                              ByVal oIndicators As CIndicatorLibBase, _
                                              ByVal lEntryRec As Integer, _
                                              ByVal fEntryValue As Single, _
                                              ByVal bCloseThruStop As Boolean, _
                                              ByVal anLongAdvisor() As Short, _
                                              ByVal anShortAdvisor() As Short, _
                                              ByVal colPositions As List(Of CPositionInfo), _
                                              ByRef tExitInfo As INSStops.TypeExitInfo, _
                                              ByRef afStopLevels() As Single _
                                              )

        Dim bLong1 As Boolean
        Dim fStop As Single, fActivationStop As Single

        ' Nothing or an empty positions list gives no calculation; tExitInfo is left as the caller
        ' passed it.
        If colPositions Is Nothing Then Exit Sub
        If colPositions.Count <= 0 Then Exit Sub


        ' Entry must be at bar 1 or later, because prices are taken from the bar before entry.
        If lEntryRec <= 0 Then Exit Sub
        If oDP Is Nothing = False Then
            ' A negative close on the bar before entry leaves the method without computing
            ' anything.
            If oDP.Close(lEntryRec - 1) < 0 Then Exit Sub

            'only using ATR look back if Unit type is ATR
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            ' With mbActive the stop is live from the entry bar and the threshold step is skipped.
            tExitInfo.bActive = mbActive


            If mbActive Then
                tExitInfo.nActiveBar = lEntryRec
            End If

            Dim nLastBar As Integer
            ' Example: entry at bar 100, Maximum Bars 10, exit bar 130 gives last bar 110; with
            ' exit bar 105 the loop stops at 105. A value of 0 means no cap.
            If mafParamValue(3) > 0 Then
                If lEntryRec + mafParamValue(3) < tExitInfo.nExitBar Then
                    nLastBar = lEntryRec + CInt(mafParamValue(3))
                Else
                    nLastBar = tExitInfo.nExitBar
                End If
            Else
                nLastBar = tExitInfo.nExitBar
            End If
            Dim afBackTestHigh() As Single
            Dim afBackTestLow() As Single
            ' The exit test checks closes only when closing through the stop is requested;
            ' otherwise it checks bar highs and lows.
            If bCloseThruStop Then
                afBackTestHigh = oDP.ArrClose
                afBackTestLow = oDP.ArrClose
            Else
                afBackTestHigh = oDP.ArrHigh
                afBackTestLow = oDP.ArrLow
            End If

            Dim afTSearchHigh() As Single
            Dim afTSearchLow() As Single

            ' Activation is tested against closes or against highs and lows, chosen separately
            ' from the exit test.
            If mbUseClosePrice Then
                afTSearchHigh = oDP.ArrClose
                afTSearchLow = oDP.ArrClose
            Else
                afTSearchHigh = oDP.ArrHigh
                afTSearchLow = oDP.ArrLow
            End If

            ' The calculation ends on the earliest option expiration in the position. The start
            ' value, one day after the last record, is never reached when there are no options.
            Dim dtExpiration As Date = oDP.Date(oDP.NumRec - 1).AddDays(1)
            For lIndex As Integer = 0 To colPositions.Count - 1
                If colPositions(lIndex).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                    If colPositions(lIndex).Contract.ExpirationDate < dtExpiration Then
                        dtExpiration = colPositions(lIndex).Contract.ExpirationDate
                    End If
                End If
            Next

            ' Example in percent units with entry value 1000 and margin 2000: Stop 25 gives an
            ' offset of 500 and an initial stop value of 500. Threshold 50 gives an activation
            ' value of 1000 + 1000 = 2000.
            Dim dPositionValue As Double = CTradeStats.PositionValueAtEntry(colPositions)
            Dim fOffset As Single = CalculateOffset(colPositions, oDP, lEntryRec, mafParamValue(1))
            Dim fActivation As Single = dPositionValue + CalculateOffset(colPositions, oDP, lEntryRec, mafParamValue(0))
            Dim fNewStopDollar As Single = dPositionValue - fOffset
            ' A stop value within 0.001 of zero is pushed out to plus or minus 0.001, keeping its
            ' sign, so it is never exactly zero when converted to a price.
            If Math.Abs(fNewStopDollar) <= 0.001F Then fNewStopDollar = 0.001F * TIIf(fNewStopDollar < 0, -1.0F, 1.0F)
            Dim fStopPosValue As Single = fNewStopDollar

            If Not tExitInfo.bActive Then
                ' Turns the activation value into an underlying price level using the close of the
                ' bar before entry. If that fails, no stop is produced.
                If Not PositionValueToPrice(fActivation, colPositions, oDP, lEntryRec - 1, oDP.Close(lEntryRec - 1), True, fActivationStop, bLong1) Then
                    Exit Sub
                End If
                tExitInfo.fThreshold = RoundLevel(fActivationStop, oDP.TickSize)
            End If

            'Initialize FIRST bar stop price
            If lEntryRec = oDP.NumRec - 1 Then
                ' When entry is the last record there is no later bar, so the entry bar's own
                ' close is used; otherwise the bar before entry is used.
                If PositionValueToPrice(fStopPosValue, colPositions, oDP, lEntryRec, oDP.Close(lEntryRec), True, fStop, bLong1) = False Then Exit Sub
            Else
                If Not PositionValueToPrice(fStopPosValue, colPositions, oDP, lEntryRec - 1, oDP.Close(lEntryRec - 1), True, fStop, bLong1) Then Exit Sub
            End If

            tExitInfo.fCurrentLossLevel = RoundLevel(fStop, oDP.TickSize)
            ' Both levels start equal, so the first bar in the loop uses this initial price.
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel


            For lBarIndex As Integer = lEntryRec To nLastBar
                ' Stops the calculation on or after the earliest option expiration, leaving
                ' nExitBar unchanged.
                If oDP.Date(lBarIndex) >= dtExpiration Then Exit Sub

                ' The level computed at the end of the previous bar becomes current, so a bar is
                ' tested against a stop derived only from earlier closes.
                tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                afStopLevels(lBarIndex) = tExitInfo.fCurrentLossLevel

                If tExitInfo.bActive Then 'stop has been activated so check to see if we need to exit, otherwise go on to next bar
                    ' A long stop is hit when the low (or close) falls to the level; a short stop
                    ' is hit when the high (or close) rises to it. If it is not hit, the code
                    ' jumps to the trailing update.
                    If Not ((bLong1 AndAlso afBackTestLow(lBarIndex) <= tExitInfo.fCurrentLossLevel) OrElse _
                            (Not bLong1 AndAlso afBackTestHigh(lBarIndex) >= tExitInfo.fCurrentLossLevel)) Then
                        GoTo GetProfit
                    End If

                    ' The hit is recorded and the method returns; the rest of afStopLevels keeps
                    ' values from earlier use.
                    tExitInfo.nExitBar = lBarIndex
                    tExitInfo.nSigExit = enuStops.enuStopPositionTrailing
                    tExitInfo.bDirection = bLong1
                    Exit Sub
                ElseIf tExitInfo.bActive = False Then    'stop activation has not been reached, checking activation
                    ' Activation follows the same direction rule against fThreshold. A bar that
                    ' activates is not checked for an exit until the next bar.
                    If bLong1 AndAlso afTSearchHigh(lBarIndex) >= tExitInfo.fThreshold Then
                        tExitInfo.bActive = True
                    ElseIf Not bLong1 AndAlso afTSearchLow(lBarIndex) <= tExitInfo.fThreshold Then
                        tExitInfo.bActive = True
                    End If
                    If tExitInfo.bActive Then
                        tExitInfo.nActiveBar = lBarIndex
                    End If
                End If

GetProfit:
                ' The stop value only ratchets upward. Example with offset 500: a value of 1800
                ' raises it to 1300, and a later drop to 1500 (candidate 1000) leaves it at 1300.
                dPositionValue = CTradeStats.PositionValue(colPositions, oDP, lBarIndex)
                fNewStopDollar = dPositionValue - fOffset
                If fNewStopDollar > fStopPosValue Then fStopPosValue = fNewStopDollar

                ' While the stop is inactive, the threshold price is recomputed from this bar's
                ' close, because the mapping from value to price can change from bar to bar.
                If Not tExitInfo.bActive Then
                    If Not PositionValueToPrice(fActivation, colPositions, oDP, lBarIndex, oDP.Close(lBarIndex), True, fActivationStop, bLong1) Then Exit Sub
                    tExitInfo.fThreshold = RoundLevel(fActivationStop, oDP.TickSize)
                End If

                ' The ratcheted value is converted at this bar's close and becomes the level
                ' tested on the next bar.
                If Not PositionValueToPrice(fStopPosValue, colPositions, oDP, lBarIndex, oDP.Close(lBarIndex), True, fStop, bLong1) Then Exit Sub
                tExitInfo.fNextLossLevel = RoundLevel(fStop, oDP.TickSize)
            Next lBarIndex
        End If


    End Sub

    ''' <summary>
    ''' Used to calculate the offset.
    ''' </summary>
    ''' <param name="fParamValue">The param offset value.</param>
    ''' <returns>The offset.</returns>
    Private Function CalculateOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fParamValue As Single) As Single
        ' Turns a parameter value into a money offset on position value according to mnUnit. A
        ' unit not listed leaves the result at 0.
        Dim fThreshold As Single
        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent
                ' Percent of the position's margin. Example: margin 2000 and a value of 25 gives
                ' 2000 × 25 × 0.01 = 500.
                fThreshold = CTradeStats.Margin(colPositions, 1.0F) * fParamValue * 0.01
            Case enuPriceUnit.enuPriceUnitPoints
                fThreshold = fParamValue
            Case enuPriceUnit.enuPriceUnitATR
                ' ATR is taken at the bar before entry over the period in parameter 2, then scaled
                ' by the value.
                Dim fAverageTrueRange As Single = oDP.ATREx(lEntryRec - 1, mafParamValue(2))
                fThreshold = (fAverageTrueRange * fParamValue)
            Case enuPriceUnit.enuPriceUnitPip
                ' Pips are scaled by the pip size only for forex; other symbols use the value as
                ' is, like points.
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    fThreshold = (oDP.ProfitData.Pip * fParamValue)
                Else
                    fThreshold = fParamValue
                End If
            Case enuPriceUnit.enuPriceUnitNone
                fThreshold = 0
        End Select
        Return fThreshold
    End Function


    ''' <summary>
    ''' Works back from a price level at lEndRec to the Threshold parameter: the position value at
    ''' that price, minus the value at entry, is turned back into parameter 0.
    ''' </summary>
    Public Overrides Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeInfo As String = String.Empty

        Try
            If aoPositions Is Nothing Then Exit Sub

            Dim colPositions As New List(Of CPositionInfo)
            For Each oPositionInfo As CPositionInfo In aoPositions
                colPositions.Add(oPositionInfo)
            Next oPositionInfo

            Dim fThresholdValue As Single
            ' fStopLevel is the price at which the position is valued, on lEndRec's date.
            Dim dPositionValue As Double = CTradeStats.PositionValue(colPositions, oDP, oDP.Date(lEndRec), oDP.Date(lEndRec), fStopLevel)
            ' A price above the entry value gives a positive threshold offset.
            fThresholdValue = dPositionValue - CTradeStats.PositionValueAtEntry(colPositions)
            mafParamValue(0) = CalculateParamFromOffset(colPositions, oDP, lEntryRec, fThresholdValue, 0)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works back from a price level to the Stop parameter. The sign is reversed compared with
    ''' CalculateThreshold, because the stop sits below the entry value.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeInfo As String = String.Empty

        Try
            ' As in CalculateExitEx, the entry bar must be at least 1, since the ATR unit reads
            ' the bar before entry.
            If lEntryRec <= 0 Then Exit Sub
            If aoPositions Is Nothing Then Exit Sub

            Dim colPositions As New List(Of CPositionInfo)
            For Each oPositionInfo As CPositionInfo In aoPositions
                colPositions.Add(oPositionInfo)
            Next oPositionInfo

            Dim dPositionValue As Double = CTradeStats.PositionValue(colPositions, oDP, oDP.Date(lEndRec), oDP.Date(lEndRec), fStopLevel)
            ' Example: entry value 1000 and a value of 500 at fStopLevel gives an offset of 500.
            Dim fOffsetValue As Single = CTradeStats.PositionValueAtEntry(colPositions) - dPositionValue
            ' Writes parameter 1 directly; in percent units with margin 2000 the 500 offset
            ' becomes 25.
            mafParamValue(1) = CalculateParamFromOffset(colPositions, oDP, lEntryRec, fOffsetValue, 1)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Used to calculate the param from the offset.
    ''' </summary>
    Private Function CalculateParamFromOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fOffset As Single, ByVal nParamIndex As Integer) As Single
        ' Reverses CalculateOffset for the current unit. When the divisor is unusable, it returns
        ' the parameter's current value unchanged. A unit not listed falls through and returns 0.
        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent
                Dim dPosMargin As Double = CTradeStats.Margin(colPositions, 1.0F)
                If dPosMargin <> 0 Then
                    ' Example: offset 500 and margin 2000 gives 500 × 100 / 2000 = 25, which
                    ' matches the CalculateOffset example.
                    Return fOffset * 100.0F / dPosMargin
                Else
                    Return mafParamValue(nParamIndex)
                End If

            Case enuPriceUnit.enuPriceUnitPoints
                Return fOffset
            Case enuPriceUnit.enuPriceUnitATR
                Dim fATR As Single = oDP.ATREx(lEntryRec - 1, mafParamValue(2))
                ' The ATR must be finite-looking (inside ±1E38) and positive before it is used as
                ' a divisor.
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    Return fOffset / fATR
                Else
                    Return mafParamValue(nParamIndex)
                End If
            Case enuPriceUnit.enuPriceUnitPip
                ' Divides by the pip size only for forex, mirroring CalculateOffset; other symbols
                ' return the offset unchanged.
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    Return fOffset / CSng(oDP.ProfitData.Pip)
                Else
                    Return fOffset
                End If
            ' With no unit, any offset maps to a parameter of 0.
            Case enuPriceUnit.enuPriceUnitNone
                Return 0

        End Select

    End Function

End Class
