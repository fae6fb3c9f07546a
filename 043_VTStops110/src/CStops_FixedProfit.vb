' Sets a profit target a fixed distance from the entry price, measured in points, percent, ATR or
' pips, then tests, plots and back-solves it. GetStop turns parameter 0 into that distance, adding
' it for longs and subtracting it for shorts. CalculateExit and Plot resolve the entry price from
' mnEntryCalcOption before calling GetStop, and CalculateParam resolves it the same way before
' turning a given target back into parameter 0. All four read the shared mafParamValue and mnUnit,
' so a change to either reaches every path.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_FixedProfit
    Inherits CStopBase
    ''' <summary>
    ''' Defaults are a target of 5, an ATR period of 14 and no bar cap (0). The stop starts in
    ''' percent units with the entry price option and shows one display line.
    ''' </summary>
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Fixed Profit Stop", "Fixed Profit", "Takes profit when price moves a fixed distance in favour of the entry.")
        InitializeParameters(3, New String() {"Target", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {5, 14, 0})
        InitializeDisplaySettings(1, New String() {"Target"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


#Region " Overridden COM Interface "

#Region " Overridden Properties "

    ''' <summary>
    ''' The text follows the current mnUnit, and an unrecognised unit ends the sentence with no unit
    ''' word.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                '-----------------------------------------------------------------------------
                '	PROCESS
                '-----------------------------------------------------------------------------

                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return "Fixed Profit Stop with a target of " & _
                                mafParamValue(0).ToString() & " points."
                    Case enuPriceUnit.enuPriceUnitPercent
                        Return "Fixed Profit Stop with a target of " & _
                                mafParamValue(0).ToString() & " percent."
                    Case enuPriceUnit.enuPriceUnitATR
                        Return "Fixed Profit Stop with a target of " & _
                                mafParamValue(0).ToString() & " ATR."
                    Case enuPriceUnit.enuPriceUnitPip
                        Return "Fixed Profit Stop with a target of " & _
                                mafParamValue(0).ToString() & " PIPs."
                    Case Else
                        Return "Fixed Profit Stop with a target of " & _
                                mafParamValue(0).ToString() & _
                                "."
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only the target, parameter 0, is adjustable; it is the one value CalculateParam writes.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return nParamIndex = 0

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#End Region

#Region " Overridden Functions/Subs "

#Region " CalculateExit "

    ''' <summary>
    ''' Scans from the entry bar to the incoming tExitInfo.nExitBar, or to the bar cap if that comes
    ''' first. The first bar that reaches the target becomes the exit, with signal
    ''' enuStopFixedProfit. The target never moves, so the next level equals the current one.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim j As Integer
        Dim fHI() As Single
        Dim fLO() As Single
        Dim lEndBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            '-----------------------------------------------------------------------------
            '	PROCESS
            '-----------------------------------------------------------------------------

            ' for now we will use the most recent entry point
            If lEntryRec <= 0 Then
                ' Entry at record 0 is refused because the Close and HighLow options read the bar
                ' before entry.
                Exit Sub
            End If

            '----------------------------------------------------------------------
            '	DON'T TRY TO WORK WITHOUT ALL PARAMS
            '----------------------------------------------------------------------
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' ATR units without a positive ATR period leave tExitInfo untouched.
                Exit Sub
            End If

            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    ' leave fEntryValue as is
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                ' For this target, a long HighLow entry takes the previous bar's high and a short
                ' takes its low, the reverse of the pivot loss stop. CalculateParam and Plot use
                ' the same mapping.
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.High(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    End If
            End Select

            tExitInfo.bActive = True
            tExitInfo.fCurrentProfitLevel = Me.GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue)
            tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel

            ' Example: entry at bar 20, a cap of 3 and an incoming exit bar of 40 give 23 < 40, so
            ' lEndBar is 23. A cap of 0 or less leaves the full range.
            If mafParamValue(2) > 0 Then
                If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then
                    lEndBar = lEntryRec + CInt(mafParamValue(2))
                Else
                    lEndBar = tExitInfo.nExitBar
                End If
            Else
                lEndBar = tExitInfo.nExitBar
            End If
            ' With bCloseThruStop, only a close at or beyond the target counts.
            If bCloseThruStop Then
                fHI = oDP.ArrClose()
                fLO = oDP.ArrClose()
            Else
                fHI = oDP.ArrHigh()
                fLO = oDP.ArrLow()
            End If

            ' Longs exit on the first bar whose high, or close, reaches the target, and shorts on
            ' the first bar whose low, or close, does. The entry bar is part of the scan.
            If bLong Then
                For j = lEntryRec To lEndBar
                    If fHI(j) >= tExitInfo.fCurrentProfitLevel Then
                        tExitInfo.nExitBar = j
                        tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                        Exit For
                    End If
                Next j
            Else
                For j = lEntryRec To lEndBar
                    If fLO(j) <= tExitInfo.fCurrentProfitLevel Then
                        tExitInfo.nExitBar = j
                        tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                        Exit For
                    End If
                Next j
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region " CalculateParam "

    ''' <summary>
    ''' Turns a target level chosen elsewhere into parameter 0 in the current unit, stored without
    ''' rounding; fStopLevel is only read. Example: a long entry of 100 with a target of 105 gives a
    ''' distance of 5. That is 5 points, 5 percent, or 2 ATR when the ATR is 2.5.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim fATR As Single
        Dim fStopDiff As Single
        Dim sNativeInfo As String = String.Empty

        Try
            '-----------------------------------------------------------------------------
            '	PROCESS
            '-----------------------------------------------------------------------------

            ' for now we will use the most recent entry point
            If lEntryRec <= 0 Then
                ' Record 0 has no earlier bar for the Close or HighLow options, so it is refused.
                Exit Sub
            End If

            '----------------------------------------------------------------------
            '	DON'T TRY TO WORK WITHOUT ALL PARAMS
            '----------------------------------------------------------------------
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            ' The entry price is resolved exactly as in CalculateExit and Plot, so the stored
            ' distance reproduces the same target in GetStop.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    ' leave fEntryValue as is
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

            ' A target on the losing side of entry gives a negative distance, and that negative
            ' value goes into parameter 0.
            If bLong Then
                fStopDiff = fStopLevel - fEntryValue
            Else
                fStopDiff = fEntryValue - fStopLevel
            End If

            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' The ATR is read at the bar before entry, as in GetStop, so the stored multiple
                ' gives back the same distance. An unusable ATR leaves parameter 0 unchanged.
                fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(1))
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    mafParamValue(0) = fStopDiff / fATR
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = (100 * fStopDiff) / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                ' Pips count only for forex; other symbols keep the raw distance in the final
                ' branch.
                mafParamValue(0) = fStopDiff / CSng(oDP.ProfitData.Pip)
            Else
                mafParamValue(0) = fStopDiff
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region " GetStop "

    ''' <summary>
    ''' Converts parameter 0 into a price distance by mnUnit. It returns entry plus that distance
    ''' for longs and entry minus it for shorts, passed through RoundLevel with the tick size.
    ''' Example: an entry of 100 at 5 percent gives a distance of 5, so 105 for a long and 95 for a
    ''' short.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single
        Dim fAddVal As Single
        Dim fATR As Single

        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(1))
            If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                fAddVal = mafParamValue(0) * fATR
            Else
                ' An unusable ATR falls back to 1% of the entry price.
                fAddVal = fEntryValue * 0.01F
            End If
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fAddVal = fEntryValue * mafParamValue(0) / 100
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            fAddVal = mafParamValue(0) * CSng(oDP.ProfitData.Pip)
        Else
            fAddVal = mafParamValue(0)
        End If

        Return CStopBase.RoundLevel(fEntryValue + CSng(IIf(bLong, fAddVal, -fAddVal)), oDP.TickSize)
    End Function

#End Region

#Region " Plot "

    ''' <summary>
    ''' Draws a flat line at each trade's target from its entry bar to its exit bar, cut short at
    ''' the bar cap. All lines go to the chart in one call that spans every record.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim fHI() As Single
        Dim fLO() As Single
        Dim afXVals()() As Single
        Dim afYVals()() As Single
        Dim anColor() As Integer
        Dim anStyle() As Short
        Dim nLineCount As Integer

        Dim bSignalFound As Boolean
        Dim bLong As Boolean
        Dim fEntryValue As Single
        Dim fLevel As Single
        Dim nNextExit As Integer
        Dim nExitBar As Integer
        Dim nNextEntry As Integer
        Dim nEntryBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            '-----------------------------------------------------------------------------
            '	PROCESS
            '-----------------------------------------------------------------------------

            If oDP.NumRec <= 0 Then
                ' An empty series draws nothing.
                Exit Sub
            End If

            '----------------------------------------------------------------------
            '	DON'T TRY TO WORK WITHOUT ALL PARAMS
            '----------------------------------------------------------------------
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' ATR units without a positive ATR period draw nothing, just as CalculateExit
                ' computes nothing.
                Exit Sub
            End If

            If mbUseClosePrice Then
                fHI = oDP.ArrClose()
                fLO = oDP.ArrClose()
            Else
                fHI = oDP.ArrHigh()
                fLO = oDP.ArrLow()
            End If

            bSignalFound = oSignals.GetNextTrade(0, nEntryBar, nExitBar, nNextExit, nNextEntry, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bSignalFound And nEntryBar = 0 Then bSignalFound = oSignals.GetNextTrade(nNextExit, nEntryBar, nExitBar, nNextExit, nNextEntry, fEntryValue, bLong)
            ' A trade running more than parameter 2 bars past entry is drawn only that far, as
            ' CalculateExit scans it.
            While bSignalFound And nEntryBar > 0
                If (mafParamValue(2) > 0) Then
                    If nExitBar > nEntryBar + mafParamValue(2) Then
                        nExitBar = nEntryBar + CInt(mafParamValue(2))
                    End If
                End If
                ' The entry price is resolved as in CalculateExit, so the line sits at the level
                ' that was tested.
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        ' leave fEntryValue as is
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryValue = oDP.Open(nEntryBar)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryValue = oDP.Close(nEntryBar - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLong Then
                            fEntryValue = oDP.High(nEntryBar - 1)
                        Else
                            fEntryValue = oDP.Low(nEntryBar - 1)
                        End If
                End Select

                fLevel = GetStop(oDP, oIndicators, bLong, nEntryBar, fEntryValue)
                ' connect the levels
                Call PlotLine(nEntryBar, fLevel, nExitBar, fLevel, enuExitCalcReset.eNoReset, afXVals, afYVals, anColor, anStyle, nLineCount)
                ' update the search parameters
                bSignalFound = oSignals.GetNextTrade(nNextExit, nEntryBar, nExitBar, nNextExit, nNextEntry, fEntryValue, bLong)
            End While

            ' The collected lines are drawn in one pass with the configured colour, style and
            ' width.
            Call PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afXVals, afYVals, anColor, anStyle, nLineCount, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#End Region

End Class
