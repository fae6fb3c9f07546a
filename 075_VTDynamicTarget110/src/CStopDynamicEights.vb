Option Strict On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor


''' <summary>
''' Trailing stop that moves in whole steps of fAmount. The step is the rounded pivot base when the
''' pivot target lies beyond entry; otherwise it is the distance from entry to the contingency
''' level. The stop starts one step on the losing side, and the first profit level is one step on
''' the winning side.
''' </summary>
Public Class CStopDynamicEights
    Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Dynamic Rule of Eights", "DynamicEights", "Trailing stop that steps by the pivot target base, or by the entry-to-contingency distance, each time the price clears the next step.")
        InitializeParameters(5, New String() {"Pivot Sensitivity", "ATR Periods", "Pivot Count", "All Cycles", "Contingency Level"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat}, _
                             New Single() {2, 14, 3, 1, 2})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(2, New String() {"Stop", "Stop Step"})
    End Sub


    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Summary = "Dynamic Rule of Eights"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds every trade's stop as line segments: a flat run at each stop level and a vertical
    ''' jump wherever the stop steps. All segments are drawn in one call at the end.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afLONGPivotValue() As Single
            Dim afSHORTPivotValue() As Single
            Dim afLONGBase() As Single
            Dim afSHORTBase() As Single
            Dim afLongLine()() As Single
            Dim afShortLine()() As Single
            Dim alBarCount() As Integer
            Dim anLineStyle() As Short
            Dim lLineCount As Integer
            Dim bTrade As Boolean
            Dim bActive As Boolean
            Dim lStartBar As Integer
            Dim lEndBar As Integer
            Dim lEndExitBar As Integer
            Dim lEntryRec As Integer, fEntryPrice As Single
            Dim bLongTrade As Boolean
            Dim fPivotBase As Single
            Dim fProfitLevel As Single, fLossLevel As Single
            Dim fLastLossLevel As Single
            Dim fAmount As Single
            Dim lRec As Integer
            Dim lLineStart As Integer
            Dim bGotSignal As Boolean

            ' With no bars there is nothing to index or draw.
            If oDP.NumRec <= 0 Then Exit Sub

            ' Parameter 1 is passed as an integer to CalculatePivotTarget and GetContingencyLevel.
            ' A value of zero or below draws nothing.
            If Me.ParameterValue(1) <= 0 Then Exit Sub

            ' Calculate the pivot points:
            If Not CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CBool(ParameterValue(3)), 100, oDP, False, afLONGPivotValue, afLONGBase) Then Exit Sub
            ' Both sides are computed up front because trades may be long or short.
            ' CPredictedTarget passes 100 * fPercentage where this passes 100. If either call
            ' fails, nothing is drawn.
            If Not CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CBool(ParameterValue(3)), 100, oDP, True, afSHORTPivotValue, afSHORTBase) Then Exit Sub

            ' Get the correct price information
            Dim afHigh() As Single
            Dim afLow() As Single

            ' Both arrays then point at the close series, so the high and low tests below compare
            ' closes.
            If mbUseClosePrice Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            ' Now loop through the trades, continuing until done:
            bGotSignal = oSignals.GetNextTrade(0, lEntryRec, lEndExitBar, lStartBar, lEndBar, fEntryPrice, bLongTrade)
            ' An entry at bar 0 is skipped. The entry price options below read bar lEntryRec -
            ' 1.
            If bGotSignal And lEntryRec = 0 Then bGotSignal = oSignals.GetNextTrade(lStartBar, lEntryRec, lEndExitBar, lStartBar, lEndBar, fEntryPrice, bLongTrade)
            Do While bGotSignal And (lEntryRec > 0)
                ' No stop line drawn yet for the current trade:
                bActive = False

                ' calcOnNextOpen keeps the price returned by GetNextTrade. calcOnStop takes the
                ' prior bar's low for longs and its high for shorts.
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        ' Nothing more to do here..
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryPrice = oDP.Open(lEntryRec)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryPrice = oDP.Close(lEntryRec - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLongTrade Then
                            fEntryPrice = oDP.Low(lEntryRec - 1)
                        Else
                            fEntryPrice = oDP.High(lEntryRec - 1)
                        End If
                End Select

                ' Get the pivot entry information for the current bar
                ' and see if both entry/reward conditions are met:

                If bLongTrade Then
                    fPivotBase = afLONGBase(lEntryRec)
                    ' The pivot is used only when it is positive and lies beyond entry in the
                    ' trade's direction.
                    bTrade = (afLONGPivotValue(lEntryRec) > 0) AndAlso (afLONGPivotValue(lEntryRec) > fEntryPrice)
                Else
                    fPivotBase = afSHORTBase(lEntryRec)
                    bTrade = (afSHORTPivotValue(lEntryRec) > 0) AndAlso (afSHORTPivotValue(lEntryRec) < fEntryPrice)
                End If

                ' If there is a valid trade with a limit, set the initial stop there...
                If bTrade Then
                    ' Example: entry 100 and a step of 2 give a long stop at 98 and a first profit
                    ' level at 102.
                    fAmount = Abs(RoundLevel(fPivotBase, oDP.TickSize))
                    If bLongTrade Then
                        ' Calculate the current loss level based on our preferences:
                        fLossLevel = RoundLevel(fEntryPrice - fAmount, oDP.TickSize)
                    Else
                        ' Calculate the current loss level based on our preferences:
                        fLossLevel = RoundLevel(fEntryPrice + fAmount, oDP.TickSize)
                    End If
                Else
                    ' Calculate contingency based on the risk we want to take on the trade:
                    fLossLevel = GetContingencyLevel(lEntryRec, bLongTrade, mnUnit, ParameterValue(4), fEntryPrice, CInt(ParameterValue(1)), True, oDP)
                    ' Use this as the amount to increase our stop as it moves further beyond the loss level...
                    If bLongTrade Then
                        ' If the contingency level is not on the losing side, this is zero or
                        ' negative. The fAmount > 0 guard below then stops the stop from ever
                        ' stepping.
                        fAmount = fEntryPrice - fLossLevel
                    Else
                        fAmount = fLossLevel - fEntryPrice
                    End If
                End If

                ' Set initial profit level one step beyond the entry...
                fProfitLevel = fEntryPrice + CSng(IIf(bLongTrade, fAmount, -fAmount))
                lLineStart = lEntryRec

                For lRec = lEntryRec To lEndExitBar
                    ' Long trades qualify when the bar low is at or above the profit level; short
                    ' trades when the bar high is at or below it.
                    If (bLongTrade And afLow(lRec) >= fProfitLevel) Or (Not bLongTrade And afHigh(lRec) <= fProfitLevel) Then
                        fLastLossLevel = fLossLevel
                        ' Either cap leaves the whole Plot before PlotPriceMultiLine, so no
                        ' trade's lines are drawn.
                        If ((afLow(lRec) - fProfitLevel) / fAmount) > 100 Then
                            Exit Sub
                        End If
                        If Abs(fProfitLevel / fAmount) > 10000 Then
                            Exit Sub
                        End If
                        'Loop thru to find stop level without exceeding profit level...
                        Do While ((bLongTrade And afLow(lRec) >= fProfitLevel) Or (Not bLongTrade And afHigh(lRec) <= fProfitLevel)) And fAmount > 0
                            ' The stop and the profit level move together until the profit level
                            ' passes this bar. Only the stop is rounded to the tick. Example: stop
                            ' 98, profit 102, step 2, bar low 105.5 gives a stop of 102 and a
                            ' profit level of 106.
                            fLossLevel = RoundLevel(fLossLevel + CSng(IIf(bLongTrade, fAmount, -fAmount)), oDP.TickSize)
                            fProfitLevel = fProfitLevel + CSng(IIf(bLongTrade, fAmount, -fAmount))
                        Loop

                        ' The first segment of a trade gets style argument 1 and later ones get 0.
                        If bActive Then
                            ' Flat segment at the previous stop, from the last change up to this
                            ' bar.
                            PlotLine(lLineStart, fLastLossLevel, lRec, fLastLossLevel, 0, afLongLine, afShortLine, alBarCount, anLineStyle, lLineCount)
                        Else
                            PlotLine(lLineStart, fLastLossLevel, lRec, fLastLossLevel, 1, afLongLine, afShortLine, alBarCount, anLineStyle, lLineCount)
                        End If
                        ' Vertical jump on this bar from the old stop to the new one.
                        PlotLine(lRec, fLastLossLevel, lRec, fLossLevel, 1, afLongLine, afShortLine, alBarCount, anLineStyle, lLineCount)
                        lLineStart = lRec
                        bActive = True
                    End If
                Next lRec

                ' Carries the last stop out to the trade's exit bar. If the stop never stepped,
                ' this is the initial stop drawn from entry.
                If bActive Then
                    PlotLine(lLineStart, fLossLevel, lEndExitBar, fLossLevel, 0, afLongLine, afShortLine, alBarCount, anLineStyle, lLineCount)
                Else
                    PlotLine(lLineStart, fLossLevel, lEndExitBar, fLossLevel, 1, afLongLine, afShortLine, alBarCount, anLineStyle, lLineCount)
                End If

                bGotSignal = oSignals.GetNextTrade(lStartBar, lEntryRec, lEndExitBar, lStartBar, lEndBar, fEntryPrice, bLongTrade)
            Loop ' Until done with all trades

            ' Draws the segments for every trade across the full bar range.
            PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afLongLine, afShortLine, alBarCount, anLineStyle, lLineCount, manLineColor, manLineStyle, manLineWidth)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Scans from entry to the caller's nExitBar. nExitBar and nSigExit are written only when the
    ''' stop is hit. fCurrentLossLevel, fNextLossLevel, bActive and nActiveBar are updated along the
    ''' way.
    ''' </summary>
    Public Overrides Sub CalculateExit(bLong As Boolean, oDP As CNSDPBase, oIndicators As CIndicatorLibBase, lEntryRec As Integer, fEntryValue As Single, bCloseThruStop As Boolean, anLongAdvisor() As Short, anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afPivotValue() As Single
            Dim afPivotBase() As Single
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afStopHigh() As Single
            Dim afStopLow() As Single
            Dim bTrade As Boolean
            Dim fTarget As Single
            Dim fAmount As Single
            Dim fProfitLevel As Single
            Dim lRec As Integer
            Dim lEndExitBar As Integer

            ' The entry must be between 1 and NumRec - 1 because the entry price options read bar
            ' lEntryRec - 1.
            If lEntryRec <= 0 Then Exit Sub
            If lEntryRec >= oDP.NumRec Then Exit Sub
            If Me.ParameterValue(1) <= 0 Then Exit Sub

            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                ' Nothing more to do here..
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            'Calculate the pivot points:
            If Not CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CBool(ParameterValue(3)), 100, oDP, Not bLong, afPivotValue, afPivotBase) Then Exit Sub

            ' Get the pivot entry information for the current bar
            ' and see if both entry/reward conditions are met:
            fTarget = afPivotValue(lEntryRec)

            If bLong Then
                bTrade = (fTarget > 0) AndAlso (fTarget > fEntryValue)
            Else
                bTrade = (fTarget > 0) AndAlso (fTarget < fEntryValue)
            End If

            ' If there is a valid trade with a limit, set the initial stop there...
            If bTrade Then
                fAmount = Abs(RoundLevel(afPivotBase(lEntryRec), oDP.TickSize))
                If bLong Then
                    tExitInfo.fCurrentLossLevel = RoundLevel(fEntryValue - fAmount, oDP.TickSize)
                Else
                    tExitInfo.fCurrentLossLevel = RoundLevel(fEntryValue + fAmount, oDP.TickSize)
                End If
            Else
                ' Calculate contingency based on the risk we want to take on the trade:
                tExitInfo.fCurrentLossLevel = GetContingencyLevel(lEntryRec, bLong, mnUnit, ParameterValue(4), fEntryValue, CInt(ParameterValue(1)), True, oDP)
                ' Use this as the amount to increase our stop as it moves further beyond the loss level...
                If bLong Then
                    fAmount = fEntryValue - tExitInfo.fCurrentLossLevel
                Else
                    fAmount = tExitInfo.fCurrentLossLevel - fEntryValue
                End If
            End If

            ' Initialize the next loss level with the current:
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
            ' Default to NOT active...
            tExitInfo.bActive = False

            ' Set initial profit level one step beyond the entry...
            fProfitLevel = fEntryValue + CSng(IIf(bLong, fAmount, -fAmount))
            ' Default ending search to exit bar
            lEndExitBar = tExitInfo.nExitBar

            ' See if we are closing through our stop or not....
            If bCloseThruStop Then
                'Close
                afStopHigh = oDP.ArrClose
                ' With bCloseThruStop, hits are tested on closes instead of the bar's low or high.
                afStopLow = oDP.ArrClose
            Else
                'High and low
                afStopHigh = oDP.ArrHigh
                afStopLow = oDP.ArrLow
            End If

            'Get the proper price data:
            If mbUseClosePrice Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            If bLong Then
                ' The hit test uses the level set on an earlier bar, before this bar can step it.
                ' bActive stays False until the first step, so the initial stop never produces an
                ' exit.
                For lRec = lEntryRec To lEndExitBar
                    'Search for a loss. Keep track of the last loss level...
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    If tExitInfo.bActive And afStopLow(lRec) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopEights
                        Exit Sub
                    End If
                    'Get the next PT level...
                    If afLow(lRec) >= fProfitLevel Then
                        ' These caps return with nExitBar unchanged and no nSigExit.
                        If ((afLow(lRec) - fProfitLevel) / fAmount) > 100 Then
                            Exit Sub
                        End If
                        If Abs(fProfitLevel / fAmount) > 10000 Then
                            Exit Sub
                        End If
                        'Loop thru to find stop level without exceeding profit level...
                        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                        ' The fProfitLevel > 0 condition also ends the loop when fAmount is not
                        ' positive, because the level then falls toward zero.
                        Do While afLow(lRec) >= fProfitLevel AndAlso fProfitLevel > 0
                            tExitInfo.fNextLossLevel = RoundLevel(tExitInfo.fNextLossLevel + fAmount, oDP.TickSize)
                            fProfitLevel = fProfitLevel + fAmount
                        Loop
                        tExitInfo.bActive = True
                        ' nActiveBar holds the last bar that moved the stop.
                        tExitInfo.nActiveBar = lRec
                    End If
                Next lRec
            Else
                'Loop thru short positions....
                For lRec = lEntryRec To lEndExitBar
                    'Search for a loss. Keep track of the last loss level...
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    ' Mirror of the long side: the stop triggers when the high reaches the level.
                    If tExitInfo.bActive And afStopHigh(lRec) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopEights
                        Exit Sub
                    End If
                    'Get the next PT level...
                    If afHigh(lRec) <= fProfitLevel Then
                        If ((fProfitLevel - afHigh(lRec)) / fAmount) > 100 Then
                            Exit Sub
                        End If

                        If Abs(fProfitLevel / fAmount) > 10000 Then
                            Exit Sub
                        End If

                        'Loop thru to find stop level without exceeding profit level...
                        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                        Do While afHigh(lRec) <= fProfitLevel AndAlso fProfitLevel > 0
                            tExitInfo.fNextLossLevel = RoundLevel(tExitInfo.fNextLossLevel - fAmount, oDP.TickSize)
                            fProfitLevel = fProfitLevel - fAmount
                        Loop
                        tExitInfo.bActive = True
                        tExitInfo.nActiveBar = lRec
                    End If
                Next lRec
            End If 'Long/short break

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Sub
End Class
