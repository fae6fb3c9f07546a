' Sets a stop a cushion beyond the Darvas box from the bar before each record: below the bottom
' for longs and above the top for shorts. GetStop turns the cushion into a price distance in
' points, percent of entry, ATR or forex pips, depending on mnUnit. It reads box tops and bottoms
' from arrays cached per symbol, which are rebuilt through indDarvas when the symbol changes or
' the arrays are too short. CalculateExit walks a trade bar by bar to find the first cross of that
' level, and Plot draws the level for each trade. CalculateParam works in reverse, turning a given
' stop level back into a cushion value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CDBStop
    Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Darvas Box Classic Stop", "DBSTOP", "Stop a cushion below the bottom of the Darvas box for longs, above its top for shorts.")
        ' Cushion is mafParamValue(0), in the unit given by mnUnit. ATR Periods is
        ' mafParamValue(1), and the exit, plot and param methods return early when the unit is ATR
        ' and this is 0 or less.
        InitializeParameters(2, New String() {"Cushion", "ATR Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {1, 14})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(1, New String() {"Stop"})
    End Sub

    ''' <summary>
    ''' Box tops, bottoms and completion flags for the whole series of msSymbol. They are filled by
    ''' indDarvas with fixed settings (close breakout and breakdown on, box size 3), not from any
    ''' system's parameters.
    ''' </summary>
    Private mafTops() As Single
    Private mafBottoms() As Single
    Private mabCompleteBox() As Boolean    ' valid only for latest bar
    Private mfPercentOffset As Single

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim s As String = String.Empty
            Try
                ' Builds the description from the current cushion, with a suffix matching the
                ' price unit.
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return "Darvas Box Classic Stop with " & mafParamValue(0) & " points cushion."

                    Case enuPriceUnit.enuPriceUnitPercent
                        Return "Darvas Box Classic Stop with " & mafParamValue(0) & "% cushion."

                    Case enuPriceUnit.enuPriceUnitATR
                        Return "Darvas Box Classic Stop with " & mafParamValue(0) & " ATR cushion."

                    Case enuPriceUnit.enuPriceUnitPip
                        Return "Darvas Box Classic Stop with " & mafParamValue(0) & " PIP cushion."

                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
            End Try
        End Get
    End Property


    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim s As String = String.Empty
        Try

            ' Entry at record 0 is rejected because both the entry options and GetStop read the
            ' previous bar. tExitInfo is left unchanged in that case.
            If lEntryRec <= 0 Then Return
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Return
            ' Replaces the given entry value with the open of the entry bar, or the close, low
            ' (long) or high (short) of the bar before it. This value affects percent distances
            ' and the ATR fallback.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong = True Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select
            Dim alUp() As Single
            Dim alDown() As Single
            ' With bCloseThruStop, only closes can trigger the stop. Otherwise a long is tested
            ' against lows and a short against highs.
            If bCloseThruStop = True Then
                alUp = oDP.ArrClose
                alDown = oDP.ArrClose
            Else
                alUp = oDP.ArrHigh
                alDown = oDP.ArrLow
            End If
            With tExitInfo
                .bActive = True
                ' The first level uses the box of the bar before entry, the same level that the
                ' first loop pass checks.
                .fCurrentLossLevel = GetStop(oDP, bLong, lEntryRec, fEntryValue)
                .fNextLossLevel = .fCurrentLossLevel
                Dim lRec As Integer
                If bLong = True Then
                    ' Scans up to the exit bar already set in tExitInfo. A stop counts only as a
                    ' cross: the previous bar must be above the level and the current bar at or
                    ' below it. For example, with a level of 47.5, lows of 48 then 47.4 trigger
                    ' the stop, but a bar that was already under 47.5 does not.
                    For lRec = lEntryRec To .nExitBar
                        .fCurrentLossLevel = .fNextLossLevel
                        If alDown(lRec - 1) > .fCurrentLossLevel And alDown(lRec) <= .fCurrentLossLevel Then
                            'we got stopped
                            .nExitBar = lRec
                            .nSigExit = enuStops.enuStopLossPivot
                            Exit Sub
                        End If
                        ' calculate the stop for next bar
                        .fNextLossLevel = GetStop(oDP, bLong, lRec + 1, fEntryValue)
                    Next
                Else
                    For lRec = lEntryRec To .nExitBar
                        .fCurrentLossLevel = .fNextLossLevel
                        ' Mirror of the long test: the previous value must be below the level and
                        ' the current value at or above it.
                        If alUp(lRec - 1) < .fCurrentLossLevel And alUp(lRec) >= .fCurrentLossLevel Then
                            'we got stopped
                            .nExitBar = lRec
                            .nSigExit = enuStops.enuStopLossPivot
                            Exit Sub
                        End If
                        ' calculate the stop for next bar
                        .fNextLossLevel = GetStop(oDP, bLong, lRec + 1, fEntryValue)
                    Next
                End If
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim s As String = String.Empty
        Try
            ' Same early exits as CalculateExit, here for an empty series or an ATR unit without a
            ' valid period.
            If oDP.NumRec <= 0 Then Return
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Return
            Dim lSigRec As Integer
            Dim lExitRec As Integer
            Dim lNextRec As Integer
            Dim lExitSignal As Integer
            Dim fEntryValue As Single
            Dim bLong As Boolean
            ' Trades are walked from record 0. A trade signalled at record 0 is skipped
            ' because the prior bar would be read.
            Dim bSuccess As Boolean = oSignals.GetNextTrade(0, lSigRec, lExitRec, lNextRec, lExitSignal, fEntryValue, bLong)
            If bSuccess And lSigRec = 0 Then bSuccess = oSignals.GetNextTrade(lNextRec, lSigRec, lExitRec, lNextRec, lExitSignal, fEntryValue, bLong)
            While bSuccess And lSigRec > 0
                ' Applies the same entry-value options as CalculateExit, so the plotted level
                ' matches the one used for exits.
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryValue = oDP.Open(lSigRec)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryValue = oDP.Close(lSigRec - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLong = True Then
                            fEntryValue = oDP.Low(lSigRec - 1)
                        Else
                            fEntryValue = oDP.High(lSigRec - 1)
                        End If
                End Select
                ' Seeded with the entry bar's level. The loop recomputes that level first, and the
                ' lRec > lSigRec test keeps it from drawing a segment on that first pass.
                Dim fPrevLevel As Single = GetStop(oDP, bLong, lSigRec, fEntryValue)
                Dim fNextLevel As Single
                Dim lRec As Integer
                For lRec = lSigRec To lExitRec
                    fNextLevel = GetStop(oDP, bLong, lRec, fEntryValue)
                    ' A segment is drawn only where the level stays the same between two bars, so
                    ' changes show as gaps rather than vertical jumps. For example, levels 47.5,
                    ' 47.5 and 48 draw one segment between the first two bars.
                    If fPrevLevel = fNextLevel And lRec > lSigRec Then
                        oPlot.PlotPriceLine(lRec - 1, fPrevLevel, lRec, fNextLevel, manLineColor(0), manLineStyle(0), manLineWidth(0))
                    End If
                    fPrevLevel = fNextLevel
                Next

                ' Continues from lNextRec, the position returned by the previous GetNextTrade
                ' call.
                bSuccess = oSignals.GetNextTrade(lNextRec, lSigRec, lExitRec, lNextRec, lExitSignal, fEntryValue, bLong)
            End While
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub

    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim s As String = String.Empty
        Try
            ' Works out the cushion that would put the stop at fStopLevel and writes it into
            ' mafParamValue(0), the one parameter that ParamAdjustable allows.
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            ' Uses the same cache-rebuild rule as GetStop, so the box arrays match the current
            ' symbol and cover the entry record.
            If StrComp(msSymbol, oDP.Symbol, vbTextCompare) <> 0 Or mafTops Is Nothing OrElse mafTops.Length - 1 < lEntryRec Then
                If Not indDarvas(oDP, 0, oDP.NumRec, True, True, 3, mafTops, mafBottoms, Nothing, mabCompleteBox) Then
                    Exit Sub
                End If
                msSymbol = oDP.Symbol
            End If

            Dim fStopPriceDistance As Single
            If mafTops.Length - 1 >= lEntryRec - 1 Then
                ' Distance from the box edge of the bar before entry to the requested level. For
                ' example, a long with bottom 48 and stop 47.5 gives 0.5.
                fStopPriceDistance = CType(IIf(bLong, mafBottoms(lEntryRec - 1) - fStopLevel, fStopLevel - mafTops(lEntryRec - 1)), Single)
            End If

            ' Converts the distance into cushion units. With percent, 0.5 against an entry of 50
            ' gives 100 * 0.5 / 50 = 1.
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                Dim fCurrentAtr As Single = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                If fCurrentAtr > -1.0E+38 And fCurrentAtr < 1.0E+38 And fCurrentAtr > 0 Then
                    ' Writes the value only when the ATR is a finite positive number, otherwise
                    ' the cushion stays unchanged.
                    mafParamValue(0) = fStopPriceDistance / fCurrentAtr
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = 100 * fStopPriceDistance / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                mafParamValue(0) = fStopPriceDistance / CSng(oDP.ProfitData.Pip)
            Else
                mafParamValue(0) = fStopPriceDistance
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stop level in effect at lEntryRec: the box bottom or top at lEntryRec - 1, moved
    ''' outward by the cushion distance and rounded to the symbol's tick size.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single
        Dim fDistance As Single
        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            Dim lengthAtr As Single = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
            ' ATR values outside this range or not positive fall back to 1 percent of the entry
            ' value, so an entry of 50 gives a distance of 0.5.
            If lengthAtr > -1.0E+38 And lengthAtr < 1.0E+38 And lengthAtr > 0 Then
                fDistance = mafParamValue(0) * lengthAtr
            Else    ' this is invalid - should not be happening - but use 1% value
                fDistance = fEntryValue * 0.01F
            End If
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fDistance = fEntryValue * mafParamValue(0) / 100
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            fDistance = mafParamValue(0) * CSng(oDP.ProfitData.Pip)
        Else
            fDistance = mafParamValue(0)
        End If

        ' Rebuilds the cache when the symbol differs (case-insensitive) or the arrays are too
        ' short for this record. A failed rebuild returns 0 as the level.
        If StrComp(msSymbol, oDP.Symbol, vbTextCompare) <> 0 Or mafTops Is Nothing OrElse mafTops.Length - 1 < lEntryRec Then
            If Not indDarvas(oDP, 0, oDP.NumRec, True, True, 3, mafTops, mafBottoms, Nothing, mabCompleteBox) Then
                Return 0
            End If
            msSymbol = oDP.Symbol
        End If
        If mafTops.Length - 1 >= lEntryRec - 1 Then
            ' For example, bottom 48 and distance 0.5 give a long stop of 47.5 before rounding,
            ' while top 52 gives a short stop of 52.5.
            Return RoundLevel(CType(IIf(bLong, mafBottoms(lEntryRec - 1) - fDistance, mafTops(lEntryRec - 1) + fDistance), Single), oDP.TickSize)
        End If

    End Function

    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim s As String = String.Empty
            Try
                ' Only index 0, the cushion, is adjustable, and it is the value CalculateParam
                ' derives from a stop level.
                Return (nParamIndex = 0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
            End Try
        End Get
    End Property

End Class
