' Works out a fixed-distance protective stop from a trade's entry price, finds the first bar after
' entry that touches it, back-solves the distance parameter from a chosen stop level, and draws
' the stop on the chart for every trade. The distance in parameter 0 is read in the stop's price
' unit: ATR multiples, percent of entry, pips (scaled by pip size for forex symbols) or plain
' price. CalculateExitEx, CalculateParamEx and PlotEx each replace the entry price using the
' entry-calc option before using it. CalculateExitEx and PlotEx both call GetStop, so the exit
' check and the chart always use the same rounded level. The public overrides only forward to the
' Ex methods, and any exception that the native-exception filter accepts is caught and logged
' there.
Option Explicit On
Option Strict On

Imports ZenveLor

Public Class CStops_FixedLoss : Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Fixed Loss Stop", "Fixed Loss", "Exits when price moves a fixed distance against the entry.")
        ' Three parameters: the stop distance (default 2), the ATR period (default 14, read only
        ' in ATR mode) and a bar cap (default 0). CalculateExitEx and PlotEx apply the cap only
        ' when it is above 0.
        InitializeParameters(3, New String() {"Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {2, 14, 0})
        ' Only the stop distance is shown among the display settings.
        InitializeDisplaySettings(1, New String() {"Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

    ''' <summary>
    ''' Only parameter 0 is reported as adjustable, and it is the one CalculateParamEx rewrites. If
    ''' an exception is caught, the Get ends without a Return, so VB gives back False.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try


                Return (nParamIndex = 0)

            Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
                modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Forwards to CalculateExitEx, which the error wrapper here guards.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)

        Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
            modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to CalculateParamEx, which the error wrapper here guards.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            CalculateParamEx(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, bLong)

        Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
            modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns parameter 0 into a price distance, puts it on the losing side of the entry and rounds
    ''' to tick size. For example, in percent mode with entry 50 and parameter 2, the distance is 1,
    ''' so a long stop is 49 and a short stop is 51, both before rounding.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single


        ' With code put in to not allow 0 or negative ATRs to screw up stops,
        '   need to re-check the values here and use another way to calculate
        '   if ATR is not valid.


        Dim fStopAdj As Single
        Dim fStopDiff As Single

        If mnUnit = enuPriceUnit.enuPriceUnitATR Then


            ' ATR is taken at the bar before entry, so the stop does not use the entry bar's own
            ' range. Callers must make sure lEntryRec is at least 1.
            fStopAdj = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
            ' The range check rejects huge sentinel values as well as zero or negative ATRs. A
            ' value that fails the check switches the method to the 1% fallback below.
            If fStopAdj > -1.0E+38 And fStopAdj < 1.0E+38 And fStopAdj > 0.0F Then

                fStopDiff = mafParamValue(0) * fStopAdj


            Else
                ' Fallback when ATR is unusable: the distance is 1% of entry, whatever parameter 0
                ' says. With entry 200 a long stop becomes 198.
                fStopDiff = (fEntryValue * 0.01F)
            End If

        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fStopDiff = (fEntryValue * mafParamValue(0)) / 100.0F
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
            ' Only forex symbols scale by pip size, so 20 pips at a pip of 0.0001 gives 0.002. For
            ' any other symbol type the parameter is used as raw price.
            If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                fStopDiff = (mafParamValue(0) * CSng(oDP.ProfitData.Pip))
            Else
                fStopDiff = mafParamValue(0)
            End If
        Else
            ' Points and any other unit fall through here, and parameter 0 is used as a raw price
            ' distance.
            fStopDiff = mafParamValue(0)
        End If

        ' IIf evaluates both arms and returns Object, which is why the result is converted with
        ' CSng before it is added.
        Return RoundLevel(fEntryValue + CSng(IIf(bLong, -fStopDiff, fStopDiff)), oDP.TickSize)
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            PlotEx(oDP, oSignals, oIndicators, oPlot, anLongAdvisor, anShortAdvisor, False, False)

        Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
            modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Arms the stop and scans from the entry bar up to an end bar, recording the first bar that
    ''' reaches the level. The incoming tExitInfo.nExitBar is read as the latest bar to check. It is
    ''' overwritten only when the stop is hit, so a miss leaves the caller's exit bar and signal
    ''' unchanged.
    ''' </summary>
    Public Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Dim fHighs() As Single
        Dim fLows() As Single
        Dim I As Integer
        Dim lFinalEnd As Integer
        Dim sNativeExceptionInfo As String = String.Empty
        Try


            'Code below will check for valid params - Actually this is not the only place
            '   where this is done. It is done in many places


            'Calculates the Stop

            If lEntryRec <= 0 Then Exit Sub


            ' An ATR stop with a non-positive period leaves tExitInfo untouched, and the stop is
            ' not even marked active.
            If mafParamValue(1) <= 0 Then
                If mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            End If

            ' The Close and HighLow options read the bar before entry, which is why entries at
            ' record 0 are rejected above.
            Select Case mnEntryCalcOption

                Case INSStops.enuEntryCalcOptions.enuEntry
                    'No change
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

            ' Marked active before the scan, so the level is reported even if no bar touches it.
            tExitInfo.bActive = True

            tExitInfo.fCurrentLossLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue)

            ' The level never moves after entry, so the next level equals the current one.
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            'Checks for stop

            If mafParamValue(2) > 0 Then
                ' Example: entry at bar 100 with a cap of 5 and an incoming exit bar of 120 gives
                ' lFinalEnd = 105. The loop is inclusive, so bars 100 to 105 (six bars) are
                ' checked. If the cap does not end before the exit bar, the exit bar is the limit.
                If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then
                    lFinalEnd = lEntryRec + CInt(mafParamValue(2))
                Else
                    lFinalEnd = tExitInfo.nExitBar
                End If
            Else
                lFinalEnd = tExitInfo.nExitBar
            End If

            ' With close-through-stop, both arrays point at closes, so intrabar extremes cannot
            ' trigger the stop.
            If bCloseThruStop = True Then
                fHighs = oDP.ArrClose
                fLows = oDP.ArrClose
            Else
                fHighs = oDP.ArrHigh
                fLows = oDP.ArrLow
            End If
            If bLong Then
                For I = lEntryRec To lFinalEnd
                    ' The comparison uses <= rather than <, so a long trade exits on the first bar
                    ' whose low merely touches the level. The short branch below mirrors this with
                    ' highs >= level.
                    If fLows(I) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = I
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If
                Next
            Else
                For I = lEntryRec To lFinalEnd
                    If fHighs(I) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = I
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If
                Next
            End If

        Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
            modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works backward from GetStop: given a stop level, it sets parameter 0 to the distance
    ''' expressed in the current unit. For example, in percent mode a long entry of 50 with a level
    ''' of 49 gives 100 * 1 / 50 = 2. Tick rounding is not undone. An invalid ATR leaves the
    ''' parameter unchanged instead of using GetStop's 1% fallback. fStopLevel is only read.
    ''' </summary>
    Public Sub CalculateParamEx(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim fStopDiff As Single
        Dim fATR As Single
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(1) <= 0 Then
                If mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            End If

            Select Case mnEntryCalcOption

                Case INSStops.enuEntryCalcOptions.enuEntry
                    'No change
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

            ' The difference is positive when the level is on the losing side for the trade's
            ' direction, and negative when it is on the winning side.
            fStopDiff = CSng(IIf(bLong, fEntryValue - fStopLevel, fStopLevel - fEntryValue))

            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                fATR = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0.0F Then
                    ' ATR comes from the same bar before entry that GetStop uses, so converting
                    ' forward and back gives the same multiple apart from rounding.
                    mafParamValue(0) = fStopDiff / fATR
                Else
                    Exit Sub
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = (100.0F * fStopDiff) / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip Then
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    mafParamValue(0) = fStopDiff / CSng(oDP.ProfitData.Pip)
                Else
                    mafParamValue(0) = fStopDiff
                End If
            Else
                mafParamValue(0) = fStopDiff
            End If
        Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
            modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the trades from bar 0 through GetNextTrade and draws one flat segment at each trade's
    ''' stop level, from entry to the trade's end bar. All segments are drawn together at the end.
    ''' bAlwaysAbove or bAlwaysBelow force every trade to be treated as short or long, so the line
    ''' sits on one side of price.
    ''' </summary>
    Public Sub PlotEx(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal bAlwaysAbove As Boolean, ByVal bAlwaysBelow As Boolean)
        Dim bLong As Boolean
        Dim fStopLevel As Single
        Dim lEntryRec As Integer
        Dim lEndRec As Integer
        Dim fEntryValue As Single
        Dim bHasData As Boolean
        Dim lStartBar As Integer
        Dim lStart As Integer
        Dim lTradeNum As Integer

        Dim afPlotPrice()() As Single
        Dim afPlotBar()() As Single
        Dim alPlotCount() As Integer
        Dim anPlotColor() As Short

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            If oDP.NumRec <= 0 Then Exit Sub

            If mafParamValue(1) <= 0 Then
                If mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            End If

            ' GetNextTrade fills the entry, end, direction and resume bar through its ByRef
            ' arguments. lStartBar from each call is where the next search begins.
            bHasData = oSignals.GetNextTrade(0, lEntryRec, lEndRec, lStartBar, lTradeNum, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bHasData And lEntryRec = 0 Then bHasData = oSignals.GetNextTrade(lStartBar, lEntryRec, lEndRec, lStartBar, lTradeNum, fEntryValue, bLong)

            ' If always plot above close for all trades, use the condition below.
            ' In this case, we don't care if the trade was long or short.
            If bAlwaysAbove = True Then
                ' The forced side has to be applied again after every GetNextTrade call, because
                ' each call overwrites bLong.
                bLong = False
            End If

            If bAlwaysBelow = True Then
                bLong = True
            End If

            ' The loop ends when there are no more trades.
            Do While bHasData And lEntryRec > 0

                ' A trade lasting longer than parameter 2 bars is drawn only up to that many bars
                ' after entry, matching the scan cap in CalculateExitEx.
                If mafParamValue(2) > 0 Then
                    ' Example: entry 100, end 130 and a cap of 10 cut the segment to end at bar
                    ' 110.
                    If lEndRec > lEntryRec + mafParamValue(2) Then
                        lEndRec = lEntryRec + CInt(mafParamValue(2))
                    End If
                End If


                Select Case mnEntryCalcOption

                    Case INSStops.enuEntryCalcOptions.enuEntry
                        'No change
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

                ' Uses the same GetStop as CalculateExitEx, so the drawn level matches the level
                ' that triggers exits.
                fStopLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue)

                ' PlotLine is given the same arrays and lStart for every trade, with color index
                ' 0. The final PlotPriceMultiLine call draws from them.
                PlotLine(lEntryRec, fStopLevel, lEndRec, fStopLevel, 0, afPlotPrice, afPlotBar, alPlotCount, anPlotColor, lStart)


                ' Resumes from the lStartBar returned by the previous call. The walk also stops if
                ' a later trade reports entry record 0.
                bHasData = oSignals.GetNextTrade(lStartBar, lEntryRec, lEndRec, lStartBar, lTradeNum, fEntryValue, bLong)

                If bAlwaysAbove = True Then
                    bLong = False
                End If

                If bAlwaysBelow = True Then
                    bLong = True
                End If

            Loop


            ' Draws every collected segment over the full bar range, 0 to NumRec - 1, with the
            ' stop's line color, style and width settings.
            PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afPlotPrice, afPlotBar, alPlotCount, anPlotColor, lStart, manLineColor, manLineStyle, manLineWidth)

        Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
            modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Describes the stop distance in its unit. Points get their own wording here, while GetStop
    ''' handles them under its default branch. If an exception is caught, Nothing is returned.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String

        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Dim sSummany As String = Nothing

            Try


                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitATR

                        sSummany = "Fixed Loss Stop with a stop of " & mafParamValue(0).ToString & " ATR."

                    Case enuPriceUnit.enuPriceUnitPercent

                        sSummany = "Fixed Loss Stop with a stop of " & mafParamValue(0).ToString & " percent."

                    Case enuPriceUnit.enuPriceUnitPoints

                        sSummany = "Fixed Loss Stop with a stop of " & mafParamValue(0).ToString & " points."

                    Case enuPriceUnit.enuPriceUnitPip

                        sSummany = "Fixed Loss Stop with a stop of " & mafParamValue(0).ToString & " PIPs."

                    Case Else
                        sSummany = "Fixed Loss Stop with a stop of " & mafParamValue(0).ToString & "."


                End Select

            Catch oEX As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo) = True
                modOTError.LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            End Try
            Return sSummany


        End Get
    End Property


End Class
