' Builds a profit-target exit from the pivot target that CalculatePivotTarget returns at a
' percentage picked by Level Type and Level Step. When that target is not beyond the entry, it
' uses GetContingencyLevel instead. Plot asks the signals object for each trade in turn and draws
' one flat target line per trade. CalculateExit handles a single trade and scans forward for the
' first bar that reaches its target. Both recompute the percentage and the pivot arrays on every
' call and read the inherited settings mnEntryCalcOption, mbUseClosePrice and mnUnit.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPredictedTarget
    Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Predicted Target", "PredictedTarget", "Profit target at a Fibonacci, Tirone or Fibonacci extension level of the pivot target; the contingency level when no pivot target lies beyond the entry.")
        ' The methods below read parameters by index in this order: 0 sensitivity, 1 ATR periods,
        ' 2 pivot count, 3 all-cycles flag, 4 level type (1 to 3), 5 level step, 6 contingency
        ' level, so reordering these arrays changes their meaning.
        InitializeParameters(7, New String() {"Pivot Sensitivity", "ATR Periods", "Pivot Count", "All Cycles", "Level Type", "Level Step", "Contingency Level"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, _
                             New Single() {2, 14, 3, 1, 1, 2, 2})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        ' This single display slot is index 0 of manLineColor, LineStyle and LineWidth, which Plot
        ' uses to draw the target.
        InitializeDisplaySettings(1, New String() {"Target"})
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim fPercentage As Single
                Dim sTemp As String = ""
                ' Level type picks a linear formula on the step: with the default step 2, types 1
                ' and 2 both give 0.50 and type 3 gives 1.38. Any other type leaves sTemp empty,
                ' so the summary is an empty string.
                Select Case MyBase.ParameterValue(4)
                    Case 1.0
                        fPercentage = CSng(0.26 + 0.12 * ParameterValue(5))
                        sTemp = "Target stop set at the  " & Format(fPercentage, "") & "% Fibonacci Level."
                    Case 2.0
                        fPercentage = CSng(0.16 + 0.17 * ParameterValue(5))
                        sTemp = "Target stop set at the  " & Format(fPercentage, "") & "% Tirone Level."
                    Case 3.0
                        ' For the extension type, step 1 is set to exactly 1 rather than the 1.26
                        ' the formula would give.
                        fPercentage = CSng(IIf(ParameterValue(5) = 1.0, 1, CSng(1.14 + 0.12 * ParameterValue(5))))
                        sTemp = "Target stop set at the  " & Format(fPercentage, "") & "% Fibonacci Extension Level."
                End Select

                Summary = sTemp

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afLONGPivotValue() As Single
            Dim afSHORTPivotValue() As Single
            Dim lEntryRec As Integer, fEntryPrice As Single
            Dim lEndExitBar As Integer, lStartBar As Integer, lEndBar As Integer
            Dim bLongTrade As Boolean, bGotSignal As Boolean
            Dim fTarget As Single
            Dim fProfitLevel As Single
            Dim fPercentage As Single

            If oDP.NumRec <= 0 Then Exit Sub

            ' A non-positive ATR period count ends plotting early, because both the pivot
            ' calculation and the contingency fallback take it as a period count.
            If Me.ParameterValue(1) <= 0 Then Exit Sub

            'Set percentage of move for Target stop

            Select Case MyBase.ParameterValue(4)
                ' This is the same mapping as Summary. If Level Type is outside 1 to 3,
                ' fPercentage stays 0 and the pivot target is requested at 0 percent.
                Case 1.0 'Fib
                    fPercentage = CSng(0.26 + 0.12 * ParameterValue(5))
                Case 2.0 'Tirone
                    fPercentage = CSng(0.16 + 0.17 * ParameterValue(5))
                Case 3.0 'Fib Ext
                    fPercentage = CSng(IIf(ParameterValue(5) = 1.0, 1, CSng(1.14 + 0.12 * ParameterValue(5))))
            End Select

            'Calculate the pivot points:

            If Not CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CBool(ParameterValue(3)), 100 * fPercentage, oDP, False, afLONGPivotValue, Nothing) Then Exit Sub
            ' The long pass uses False and the short pass True as the direction flag, matching Not
            ' bLong in CalculateExit. The percentage is scaled by 100, so the defaults pass 50. No
            ' base array is requested, and if either pass fails nothing is drawn.
            If Not CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CBool(ParameterValue(3)), 100 * fPercentage, oDP, True, afSHORTPivotValue, Nothing) Then Exit Sub

            'Get the proper price data:

            Dim afHigh() As Single
            Dim afLow() As Single

            If mbUseClosePrice Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            ' The first trade is searched from bar 0, and each later search starts at the previous
            ' trade's exit bar.
            bGotSignal = oSignals.GetNextTrade(0, lEntryRec, lEndExitBar, lStartBar, lEndBar, fEntryPrice, bLongTrade)

            ' With no first trade, nothing is drawn. A trade at bar 0 is skipped.
            If bGotSignal And lEntryRec = 0 Then bGotSignal = oSignals.GetNextTrade(lEndExitBar, lEntryRec, lEndExitBar, lStartBar, lEndBar, fEntryPrice, bLongTrade)
            If lEntryRec = 0 Then Exit Sub

            ' Now loop through the trades, continuing until done:
            Dim bTrade As Boolean

            Do While bGotSignal
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        ' Nothing more to do here..
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryPrice = oDP.Open(lEntryRec)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        ' The close and high/low options read the bar before entry, which is why
                        ' an entry at bar 0 must be skipped.
                        fEntryPrice = oDP.Close(lEntryRec - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLongTrade Then
                            fEntryPrice = oDP.High(lEntryRec - 1)
                        Else
                            fEntryPrice = oDP.Low(lEntryRec - 1)
                        End If
                End Select

                ' Get the pivot entry information for the current bar
                ' and see if both entry/reward conditions are met:

                If bLongTrade Then
                    fTarget = afLONGPivotValue(lEntryRec)
                    ' A pivot target counts only when it is positive and on the profitable side of
                    ' the entry. For a long entry at 100, a target of 104 is used, while 98 or 0
                    ' sends the trade to the contingency level.
                    bTrade = (fTarget > 0) AndAlso (fTarget > fEntryPrice)
                Else
                    fTarget = afSHORTPivotValue(lEntryRec)
                    bTrade = (fTarget > 0) AndAlso (fTarget < fEntryPrice)
                End If

                ' If there is a valid trade with a limit, set the target there...
                If bTrade Then
                    ' The accepted target is snapped to the instrument tick size through
                    ' RoundLevel.
                    fProfitLevel = RoundLevel(fTarget, oDP.TickSize)
                Else
                    'if we didn't trade or there is no pivot, contingency when we are losing money
                    fProfitLevel = GetContingencyLevel(lEntryRec, bLongTrade, mnUnit, ParameterValue(6), fEntryPrice, CInt(ParameterValue(1)), False, oDP)
                End If

                ' Each trade gets one flat line from its entry bar to its exit bar at the chosen
                ' level, using display slot 0.
                oPlot.PlotPriceLine(lEntryRec, fProfitLevel, lEndExitBar, fProfitLevel, manLineColor(0), MyBase.LineStyle(0), MyBase.LineWidth(0))

                bGotSignal = oSignals.GetNextTrade(lEndExitBar, lEntryRec, lEndExitBar, lStartBar, lEndBar, fEntryPrice, bLongTrade)
            Loop ' Until done with all trades

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CalculateExit(bLong As Boolean, oDP As CNSDPBase, oIndicators As CIndicatorLibBase, lEntryRec As Integer, fEntryValue As Single, bCloseThruStop As Boolean, anLongAdvisor() As Short, anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afPivotValue() As Single
            Dim fProfitLevel As Single
            Dim lRec As Integer
            Dim fPercentage As Single


            ' The entry must lie inside the data and after bar 0, because the close and high/low
            ' entry options read the prior bar.
            If lEntryRec <= 0 Then Exit Sub
            If lEntryRec >= oDP.NumRec Then Exit Sub
            If Me.ParameterValue(1) <= 0 Then Exit Sub

            ' The entry price is overridden the same way as in Plot, so the plotted and evaluated
            ' targets start from the same price.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                ' Nothing more to do here..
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

            ' Set percentage of move for Target stop

            Select Case MyBase.ParameterValue(4)
                Case 1.0 'Fib
                    fPercentage = CSng(0.26 + 0.12 * ParameterValue(5))
                Case 2.0 'Tirone
                    fPercentage = CSng(0.16 + 0.17 * ParameterValue(5))
                Case 3.0 'Fib Ext
                    fPercentage = CSng(IIf(ParameterValue(5) = 1.0, 1, CSng(1.14 + 0.12 * ParameterValue(5))))
            End Select


            'Always produce exit
            tExitInfo.bActive = True


            'Calculate the pivot points:
            If Not CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CBool(ParameterValue(3)), 100 * fPercentage, oDP, Not bLong, afPivotValue, Nothing) Then Exit Sub


            Dim bTrade As Boolean

            ' afPivotValue holds one target per bar, and only the entry bar's value is used.
            ' bActive was set True before the pivot calculation, so a failed calculation still
            ' leaves the exit active with the caller's profit level.
            fProfitLevel = afPivotValue(lEntryRec)
            If bLong Then
                bTrade = (fProfitLevel > 0) AndAlso (fProfitLevel > fEntryValue)
            Else
                bTrade = (fProfitLevel > 0) AndAlso (fProfitLevel < fEntryValue)
            End If

            ' The contingency fallback passes parameter 6 and the False flag exactly as Plot does,
            ' keeping both paths on the same level.
            If bTrade Then
                'Use the pivot target as the profit level
                tExitInfo.fCurrentProfitLevel = RoundLevel(fProfitLevel, oDP.TickSize)
            Else
                'if we didn't trade or there is no profit level, use contingency when we are losing money
                tExitInfo.fCurrentProfitLevel = GetContingencyLevel(lEntryRec, bLong, mnUnit, ParameterValue(6), fEntryValue, CInt(ParameterValue(1)), False, oDP)
            End If


            ' Bringing through the pivot value to the next few bars
            tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel

            'Get the proper price data:

            Dim afPrices() As Single

            ' The target stays fixed for the whole trade. Longs test the high, or the close when
            ' mbUseClosePrice is set, from the entry bar itself up to the caller's nExitBar.
            If bLong Then
                If mbUseClosePrice Then
                    afPrices = oDP.ArrClose
                Else
                    afPrices = oDP.ArrHigh
                End If

                'Loop thru and find if the price hit the target...
                For lRec = lEntryRec To tExitInfo.nExitBar
                    If afPrices(lRec) >= tExitInfo.fCurrentProfitLevel Then
                        ' For example, a long target of 104 with highs of 102, 103.5 and 104.25
                        ' from entry exits on the third bar, which shortens nExitBar and tags the
                        ' exit as a pivot profit. If no bar reaches the target, nExitBar and
                        ' nSigExit stay as the caller set them.
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopProfitPivot
                        Exit Sub
                    End If
                Next lRec
            Else
                If mbUseClosePrice Then
                    afPrices = oDP.ArrClose
                Else
                    afPrices = oDP.ArrLow
                End If

                'Loop thru and find if the price hit the target...
                For lRec = lEntryRec To tExitInfo.nExitBar

                    ' Mirroring the long test, a short exits on the first bar whose low, or close,
                    ' is at or below the target.
                    If afPrices(lRec) <= tExitInfo.fCurrentProfitLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopProfitPivot
                        Exit Sub
                    End If
                Next lRec
            End If


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

End Class
