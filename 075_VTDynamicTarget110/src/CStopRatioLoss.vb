' Sets a fixed loss stop from a pivot-based price target. The stop sits on the opposite side of
' the entry price from the target, at Ratio times the entry-to-target distance, and falls back to
' GetContingencyLevel when the target is missing or not beyond the entry. CalculateExit and Plot
' repeat the same entry-price adjustment, level-type percentage and stop formula, so a change to
' one must be mirrored in the other for the plotted line to match the exits. CalculateExit scans
' forward from the entry bar for the first bar that breaches the stop. Plot walks every trade from
' the signals object and draws each stop as a flat line from entry to exit, reading parameters by
' index in the order the constructor registers them.
Imports ZenveLor

Public Class CStopRatioLoss
    Inherits ZenveLor.CStopBase

    ''' <summary>
    ''' Registers the nine parameters whose positions the other members read through ParameterValue.
    ''' With the defaults, Level Type 1 and Level Step 2 give a percentage of 0.26 + 0.12 * 2 =
    ''' 0.50, so 50 is passed to the target calculation. Ratio 1 puts the stop as far below a long
    ''' entry as the target is above it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeDescription("Ratio Loss", "RatioLoss", "Loss stop on the far side of the entry from the pivot target, at the ratio times the entry-to-target distance; the contingency level when no target lies beyond the entry.")
        InitializeParameters(9, New String() {"Pivot Sensitivity", "ATR Periods", "Pivot Count", "All Cycles", "Level Type", "Level Step", "Ratio", "Contingency Level", "Custom Percentage"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {2, 14, 3, 1, 1, 2, 1, 2, 50})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        ' One display line named Stop, whose colour, style and width at index 0 are used by Plot.
        InitializeDisplaySettings(1, New String() {"Stop"})
    End Sub
    
    ''' <summary>
    ''' Fills tExitInfo for one trade by setting the loss level. When a bar from lEntryRec up to the
    ''' incoming tExitInfo.nExitBar breaches that level, it moves nExitBar to the earliest such bar
    ''' and marks the exit as a pivot loss stop. The incoming nExitBar is the upper bound of the
    ''' scan and stays unchanged when no bar breaches.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Const sPROCEDURE As String = "CStopRatioLoss.CalculateExit()"
        
        Dim sNative As String = ""
        Dim fModRatio As Single
        Dim fTarget() As Single
        
        Try
            Dim lBar As Integer
            Dim fRatio As Single
            Dim fTargetSize As Single
            Dim bConditionsMet As Boolean
            
            fRatio = ParameterValue(6)
            
            ' Entry bar 0 is rejected because the Close and HighLow entry options below read the
            ' bar before the entry.
            If lEntryRec <= 0 Then
                Exit Sub
            End If
            
            ' An entry at or past NumRec has no bar to read, so no stop is set.
            If lEntryRec >= oDP.NumRec Then
                Exit Sub
            End If
            
            ' A zero or negative ATR period cannot feed the target or contingency calculations, so
            ' the method returns without touching tExitInfo.
            If ParameterValue(1) <= 0 Then
                Exit Sub
            End If
            
            'Set entry price for stop calculation based on entry calc option
            Select Case mnEntryCalcOption
            ' Entry keeps the passed fEntryValue and Open uses the entry bar's own open. Close and
            ' HighLow use the prior bar, with HighLow taking its low for a long and its high for a
            ' short.
            Case INSStops.enuEntryCalcOptions.enuEntry
                '        Do nothing.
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
            
            ' Level Type picks the percentage handed to the pivot target. Type 0 uses Custom
            ' Percentage / 100, while types 1 and 2 are linear in Level Step, and step 2 gives
            ' 0.50 for both (0.26 + 0.24 and 0.16 + 0.34). Type 3 gives 1 at step 1 and 1.14 +
            ' 0.12 * step otherwise, so step 2 gives 1.38. Any other type leaves fModRatio at 0.
            Select Case ParameterValue(4)
                Case 0
                    fModRatio = ParameterValue(8) / 100
                Case 1
                    fModRatio = 0.26 + (0.12 * ParameterValue(5))
                Case 2
                    fModRatio = 0.16 + (0.17 * ParameterValue(5))
                Case 3
                    fModRatio = IIf(ParameterValue(5) = 1, 1, 1.14 + (0.12 * ParameterValue(5)))
            End Select
            
            
            'Initialize the exit info array field.
            tExitInfo.bActive = True
            
            ' The target is computed with the direction flag Not bLong, which matches Plot reading
            ' the False array for longs and the True array for shorts. If the calculation fails,
            ' the method returns with bActive already set and the loss levels as received.
            If Not modPivotTarget.CalculatePivotTarget(ParameterValue(0), CInt(ParameterValue(1)), CInt(ParameterValue(2)), (ParameterValue(3) <> 0), 100 * fModRatio, oDP, Not bLong, fTarget, Nothing) Then Exit Sub
            
            ' Target value at the entry bar, rounded with the tick size before it is compared and
            ' used in the formula.
            fTargetSize = RoundLevel(fTarget(lEntryRec), oDP.TickSize)
            
            ' A usable target must be positive and lie beyond the entry in the trade's favour:
            ' above it for a long, below it for a short.
            If bLong Then
                bConditionsMet = (fTargetSize > 0 And fTargetSize > fEntryValue)
            Else
                bConditionsMet = (fTargetSize > 0 And fTargetSize < fEntryValue)
            End If
            
            If bConditionsMet Then
                
                ' Equals entry - Ratio * (target - entry). For example, a long at 100 with target
                ' 110 and Ratio 2 gives 3 * 100 - 2 * 110 = 80. A short at 100 with target 90 and
                ' Ratio 1 gives 200 - 90 = 110.
                tExitInfo.fCurrentLossLevel = RoundLevel(((fRatio + 1) * fEntryValue) - (fRatio * fTargetSize), oDP.TickSize)
                
            Else
                'If a pattern based stop was selected use it on the
                'day of the entry...
                tExitInfo.fCurrentLossLevel = GetContingencyLevel(lEntryRec, bLong, mnUnit, ParameterValue(7), fEntryValue, CInt(ParameterValue(1)), True, oDP)
                
            End If
            
            ' The stop does not trail, so the next level is the same as the current one.
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
            
            'Determine exit date.
            
            If bLong Then
                Dim fExitStopLineArray() As Single
                
                ' With mbUseClosePrice only a close at or below the stop counts; otherwise the
                ' bar's low reaching it triggers the long exit.
                If mbUseClosePrice Then
                    fExitStopLineArray = oDP.ArrClose
                Else
                    fExitStopLineArray = oDP.ArrLow
                End If

                ' The entry bar itself is tested, and the first breach ends the method, so
                ' nExitBar becomes the earliest breaching bar.
                For lBar = lEntryRec To tExitInfo.nExitBar
                    If fExitStopLineArray(lBar) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lBar
                        tExitInfo.nSigExit = enuStops.enuStopLossPivot
                        Exit Sub
                    End If
                Next
            Else
                'short position
                Dim fExitStopLineArray() As Single
                
                
                ' Mirror of the long case: a close, or otherwise the bar's high, at or above the
                ' stop triggers the short exit.
                If mbUseClosePrice Then
                    fExitStopLineArray = oDP.ArrClose
                Else
                    fExitStopLineArray = oDP.ArrHigh
                End If

                
                For lBar = lEntryRec To tExitInfo.nExitBar
                    If fExitStopLineArray(lBar) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lBar
                        tExitInfo.nSigExit = enuStops.enuStopLossPivot
                        Exit Sub
                    End If
                Next
            End If
            
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)
            ' Only exceptions for which FilterNativeException returns True are caught. They are
            ' logged with the native details it wrote into sNative, and tExitInfo keeps whatever
            ' was set before the failure.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
    End Sub
    
    ''' <summary>
    ''' Draws the stop for every trade the signals object reports. Both direction target arrays are
    ''' computed once for all bars, then each trade gets the same entry adjustment, target condition
    ''' and formula as CalculateExit. Each line runs flat from the entry bar to that trade's exit
    ''' bar.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Const sPROCEDURE As String = "CStopRatioLoss.Plot()"
        
        Dim fTarget() As Single
        Dim fPriceLine() As Single
        Dim bIsLong As Boolean
        Dim fEntryPrice As Single
        Dim fModRatio As Single
        Dim lEntryBar As Integer
        Dim lChartIndex As Integer
        Dim nNextExitBar As Integer
        Dim nNextExitType As Integer
        Dim sNative As String = ""
        
        Try
            Dim anStopLineArray() As Single
            Dim anPlotStopLineArray() As Single   'Always Long Stops
            Dim bNextTrade As Boolean
            Dim bConditionsMet As Boolean
            Dim fRatio As Single
            
            fRatio = ParameterValue(6)
            
            'Check if the chart has been previously created
            If oDP.NumRec <= 0 Then
                Exit Sub
            End If
            
            ' A zero or negative ATR period draws nothing, matching the guard in CalculateExit.
            If ParameterValue(1) <= 0 Then
                Exit Sub
            End If
            
            Dim fTargetSize As Single
            Dim fStopPriceLine As Single
            
            Select Case MyBase.ParameterValue(4)
                Case 0
                    fModRatio = ParameterValue(8) / 100
                Case 1
                    fModRatio = 0.26 + (0.12 * ParameterValue(5))
                Case 2
                    fModRatio = 0.16 + (0.17 * ParameterValue(5))
                Case 3
                    fModRatio = IIf(ParameterValue(5) = 1, 1, 1.14 + (0.12 * ParameterValue(5)))
            End Select
            
            
            ' The False array serves long trades and the True array short trades, mirroring the
            ' Not bLong flag in CalculateExit. If either calculation fails, nothing is drawn.
            If Not modPivotTarget.CalculatePivotTarget(ParameterValue(0), _
                                                       CInt(ParameterValue(1)), _
                                                       CInt(ParameterValue(2)), _
                                                       (ParameterValue(3) <> 0), _
                                                       100 * fModRatio, _
                                                       oDP, _
                                                       False, _
                                                       fTarget, _
                                                       Nothing) _
            Then Exit Sub
            
            If Not modPivotTarget.CalculatePivotTarget(ParameterValue(0), _
                                                       CInt(ParameterValue(1)), _
                                                       CInt(ParameterValue(2)), _
                                                       (ParameterValue(3) <> 0), _
                                                       100 * fModRatio, _
                                                       oDP, _
                                                       True, _
                                                       fPriceLine, _
                                                       Nothing) _
            Then Exit Sub
            
            
            If mbUseClosePrice Then
                anStopLineArray = oDP.ArrClose
                anPlotStopLineArray = oDP.ArrClose
            Else
                anStopLineArray = oDP.ArrHigh
                anPlotStopLineArray = oDP.ArrLow
            End If
            
            'get next trade
            bNextTrade = oSignals.GetNextTrade(0, lEntryBar, nNextExitBar, nNextExitType, lChartIndex, fEntryPrice, bIsLong)
            
            ' A first trade at bar 0 is skipped.
            If bNextTrade And lEntryBar = 0 Then bNextTrade = oSignals.GetNextTrade(nNextExitBar, lEntryBar, nNextExitBar, nNextExitType, lChartIndex, fEntryPrice, bIsLong)
            ' Trades at bar 0 are not plotted because the Close and HighLow entry options read the
            ' prior bar. If the trade after a bar-0 trade also starts at bar 0, the whole loop is
            ' skipped.
            If lEntryBar <> 0 Then
                
                ' Each iteration passes the previous trade's exit bar as the starting point of the
                ' next GetNextTrade call.
                Do While bNextTrade
                    'Set entry price for stop calculation based on entry calc option
                    Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        '        Do nothing.
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryPrice = oDP.Open(lEntryBar)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryPrice = oDP.Close(lEntryBar - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bIsLong Then
                            fEntryPrice = oDP.Low(lEntryBar - 1)
                        Else
                            fEntryPrice = oDP.High(lEntryBar - 1)
                        End If
                        
                    End Select
                    
                    ' Longs read the target from the False array and shorts from the True array,
                    ' each at the entry bar.
                    If bIsLong Then
                        fTargetSize = RoundLevel(fTarget(lEntryBar), oDP.TickSize)
                        bConditionsMet = (fTargetSize > 0 And fTargetSize > fEntryPrice)
                    Else
                        fTargetSize = RoundLevel(fPriceLine(lEntryBar), oDP.TickSize)
                        bConditionsMet = (fTargetSize > 0 And fTargetSize < fEntryPrice)
                    End If
                    
                    If bConditionsMet Then
                        ' Same formula as the loss level in CalculateExit; for a long entry at 100
                        ' with target 110 and Ratio 1 the line is drawn at 90.
                        fStopPriceLine = RoundLevel(((fRatio + 1) * fEntryPrice) - (fRatio * fTargetSize), oDP.TickSize)
                    Else
                        'If a pattern based stop was selected use it on the
                        'day of the entry...
                        fStopPriceLine = GetContingencyLevel(lEntryBar, bIsLong, mnUnit, ParameterValue(7), fEntryPrice, CInt(ParameterValue(1)), True, oDP)
                    End If
                    
                    'plot the stop line
                    oPlot.PlotPriceLine(lEntryBar, fStopPriceLine, nNextExitBar, fStopPriceLine, manLineColor(0), LineStyle(0), LineWidth(0))
                    
                    
                    'get the next trade signal
                    bNextTrade = oSignals.GetNextTrade(nNextExitBar, lEntryBar, nNextExitBar, nNextExitType, lChartIndex, fEntryPrice, bIsLong)
                Loop
                
            End If
            
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
    End Sub
    
    
    ''' <summary>
    ''' Descriptive text built only from the Ratio parameter, stated as that ratio to 1.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Const sPROCEDURE As String = "Summary()"
            
            Dim sNative As String = ""
            
            Try
                Dim sMsg As String
                Dim fRatio As Single
                
                sMsg = ""
                fRatio = MyBase.ParameterValue(6)
                
                sMsg = "Ratio Loss Stop with a Ratio of " & Format(fRatio, "") & " : 1"
                
                Summary = sMsg
                
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
    End Property
        
End Class
