' Places a loss stop a cushion beyond the latest pivot that the pivot-point calculation reports as
' of the bar before entry, then tests, plots and back-solves it. GetStop does the core work: it
' finds the pivot for the side and term, turns parameter 0 into a price distance by unit, and
' returns the level with the pivot bar and price. CalculateExit and Plot both resolve the entry
' price from mnEntryCalcOption before calling it, so the two must stay in step. CalculateParam
' goes the other way, writing parameter 0 and possibly mnUnit, which every later call reads.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Loss stop a cushion beyond the latest pivot for mnTerm: below the pivot low for
''' longs, above the pivot high for shorts. Parameter 0 is the cushion, 1 the value passed to ATREx,
''' 2 an optional bar cap.
''' </summary>
Public Class CStops_FixedLossPivotPoint
    Inherits CStopBase
    ''' <summary>
    ''' Declares three parameters with defaults 0, 14 and 0. A bar cap of 0 lets CalculateExit and
    ''' Plot run to the trade's own exit bar. Two display lines, Stop and Pivot, are set up, and the
    ''' stop starts in percent units, medium term, with the entry price option.
    ''' </summary>
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Fixed Loss Pivot Point", "Loss Pivot", "Sets the loss stop a cushion beyond the last pivot of the chosen term before entry.")
        InitializeParameters(3, New String() {"Cushion", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {0, 14, 0})
        InitializeDisplaySettings(2, New String() {"Stop", "Pivot"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, enuTerm.enuTermMedium, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


#Region " Overridden COM Interface "

#Region " Overridden Properties "

    ''' <summary>
    ''' Builds the text from mnTerm and mnUnit. An unrecognised term reads as "? term", and an
    ''' unrecognised unit ends the sentence with no unit word. The text follows mnUnit as it
    ''' currently stands, so a unit that CalculateParam has switched to points shows up here.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sTERM As String
            Dim sNativeInfo As String = String.Empty

            Try
                '-----------------------------------------------------------------------------
                '	PROCESS
                '-----------------------------------------------------------------------------

                Select Case mnTerm
                    Case enuTerm.enuTermShort
                        sTERM = "short Term"
                    Case enuTerm.enuTermMedium
                        sTERM = "medium Term"
                    Case enuTerm.enuTermLong
                        sTERM = "long Term"
                    Case Else
                        sTERM = "? term"
                End Select
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return "Fixed Loss Pivot Point (" & sTERM & ")" & _
                                " with a cushion of " & _
                                mafParamValue(0).ToString() & " points."
                    Case enuPriceUnit.enuPriceUnitPercent
                        Return "Fixed Loss Pivot Point (" & sTERM & ")" & _
                                " with a cushion of " & _
                                mafParamValue(0).ToString() & " percent."
                    Case enuPriceUnit.enuPriceUnitATR
                        Return "Fixed Loss Pivot Point (" & sTERM & ")" & _
                                " with a cushion of " & _
                                mafParamValue(0).ToString() & " ATR."
                    Case enuPriceUnit.enuPriceUnitPip
                        Return "Fixed Loss Pivot Point (" & sTERM & ")" & _
                                " with a cushion of " & _
                                mafParamValue(0).ToString() & " PIPs."
                    Case Else
                        Return "Fixed Loss Pivot Point (" & sTERM & ")" & _
                                " with a cushion of " & _
                                mafParamValue(0).ToString() & _
                                "."
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only parameter 0, the cushion, is reported as adjustable, which matches CalculateParam
    ''' writing back to parameter 0 alone.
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

#Region " CalculateExit "

    ''' <summary>
    ''' Finds the bar where the pivot loss stop is hit and writes the level into tExitInfo, plus the
    ''' exit bar and signal when the stop is hit. On entry, tExitInfo.nExitBar holds the last bar to
    ''' search. The scan covers lEntryRec through that bar, or through the bar cap if it comes
    ''' first, with both ends included, and it stops at the first touch.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim j As Integer
        Dim fHI() As Single
        Dim fLO() As Single
        Dim lEXTERM_Mult As Integer
        Dim fPP As Single
        Dim bOK As Boolean
        Dim lEndBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            '-----------------------------------------------------------------------------
            '	PROCESS
            '-----------------------------------------------------------------------------

            ' for now we will use the most recent entry point
            If lEntryRec <= 0 Then
                ' Entry at record 0 is refused because GetStop and the Close and HighLow entry
                ' options read the bar before entry.
                Exit Sub
            End If

            '----------------------------------------------------------------------
            '	DON'T TRY TO WORK WITHOUT ALL PARAMS
            '----------------------------------------------------------------------
            If oDP.NumRec <= 0 Then
                Exit Sub
            ElseIf mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' ATR units need a positive ATR period; without one tExitInfo is left untouched.
                Exit Sub
            End If

            ' Open reads the entry bar itself, while Close and HighLow read the bar before entry.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    ' leave fEntryValue as is
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                ' For this stop a long enuHighLow entry takes the previous bar's low and a short
                ' its high; Plot uses the same mapping and must stay in step.
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            tExitInfo.bActive = True
            tExitInfo.fCurrentLossLevel = Me.GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue, lEXTERM_Mult, fPP, bOK)
            ' The next level equals the current one because this stop stays fixed for the whole
            ' trade.
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            ' When no pivot exists before entry there is no level to test, so the bar scan is
            ' skipped and nExitBar keeps its incoming value.
            If Not bOK Then
                Exit Sub
            End If

            ' Parameter 2 caps the search. With entry at bar 10, a cap of 5 and an incoming exit
            ' bar of 20, 10 + 5 < 20 gives lEndBar 15. With an exit bar of 12 instead, the exit
            ' bar wins. A cap of 0 or less means no cap.
            If mafParamValue(2) > 0 Then
                If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then
                    lEndBar = lEntryRec + CInt(mafParamValue(2))
                Else
                    lEndBar = tExitInfo.nExitBar
                End If
            Else
                lEndBar = tExitInfo.nExitBar
            End If
            ' With bCloseThruStop both arrays are the closes, so the stop counts as hit only when
            ' a close reaches it, not an intraday high or low.
            If bCloseThruStop Then
                fHI = oDP.ArrClose()
                fLO = oDP.ArrClose()
            Else
                fHI = oDP.ArrHigh()
                fLO = oDP.ArrLow()
            End If

            ' A long is stopped on the first bar whose low, or close, is at or below the level.
            ' The entry bar itself is included.
            If bLong Then
                For j = lEntryRec To lEndBar
                    If fLO(j) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = j
                        tExitInfo.nSigExit = enuStops.enuStopLossPivot
                        Exit For
                    End If
                Next j
            Else
                ' A short is stopped on the first bar whose high, or close, is at or above the
                ' level.
                For j = lEntryRec To lEndBar
                    If fHI(j) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = j
                        tExitInfo.nSigExit = enuStops.enuStopLossPivot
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
    ''' Back-solves the cushion from a stop level chosen elsewhere and stores it in parameter 0 in
    ''' the current unit, rounded to two places. It walks the pivot chain back from lEntryRec. If a
    ''' pivot lies beyond the given level, fStopLevel is rewritten through ByRef: to the lower of
    ''' entry and pivot low for longs, or the higher of entry and pivot high for shorts.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim fATR As Single
        Dim fLoopPrice As Single
        Dim oDataFinder As COTDPBase
        Dim oPPData As CCalculationsBase
        Dim lPPIndex As Integer
        Dim lEXTERM_Mult As Integer
        Dim fNewStopDiff As Single
        Dim afParams() As Single = {0}
        Dim bDone As Boolean = False
        Dim sNativeInfo As String = String.Empty

        Try
            '-----------------------------------------------------------------------------
            '	PROCESS
            '-----------------------------------------------------------------------------

            If fStopLevel <= 0 Then
                ' A zero or negative level means there is no stop to translate.
                Exit Sub
            End If

            ' can not work with naive stops
            If bLong And fStopLevel > fEntryValue Then
                ' Longs need the stop at or below entry and shorts need it at or above entry;
                ' otherwise nothing is changed.
                Exit Sub
            ElseIf Not bLong And fStopLevel < fEntryValue Then
                Exit Sub
            End If

            oDataFinder = oDP
            ' afParams holds a single 0, the same request GetStop makes, so both read the same
            ' pivot series for mnTerm.
            oPPData = oDataFinder.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afParams)

            lEXTERM_Mult = lEntryRec
            ' Each pass reads the pivot reported at lEXTERM_Mult and then moves to that pivot's
            ' bar, so the walk steps back one pivot at a time. A negative index means there is no
            ' pivot, and the method returns with nothing changed.
            While Not bDone
                ' here, lEXTERM_Mult is the YESTERDAY value
                lPPIndex = oPPData.IntegerData(CShort(IIf(bLong, enuDataIndexType.eIndexForLongs, enuDataIndexType.eIndexForShorts)), lEXTERM_Mult)
                If lPPIndex < 0 Then
                    Exit Sub
                End If
                If bLong Then
                    fLoopPrice = oDP.Low(lPPIndex)
                    fNewStopDiff = fLoopPrice - fStopLevel
                Else
                    fLoopPrice = oDP.High(lPPIndex)
                    fNewStopDiff = fStopLevel - fLoopPrice
                End If

                ' A negative gap means the pivot lies beyond the requested stop. Long example:
                ' entry 100, stop 95 and pivot low 94 give a gap of -1. The stop becomes Min(100,
                ' 94) = 94, and since entry is not below the pivot, the cushion is 0.
                If fNewStopDiff < 0 Then
                    ' ok, the stop was taken out, adjust everything
                    fStopLevel = CSng(IIf(bLong, Math.Min(fEntryValue, fLoopPrice), Math.Max(fEntryValue, fLoopPrice)))
                    If bLong Then
                        fNewStopDiff = CSng(IIf(fEntryValue < fLoopPrice, fLoopPrice - fEntryValue, 0))
                    Else
                        fNewStopDiff = CSng(IIf(fEntryValue > fLoopPrice, fEntryValue - fLoopPrice, 0))
                    End If
                    bDone = True
                Else
                    ' For a long, fLoopPrice - fNewStopDiff is just fStopLevel, so the loop ends
                    ' once the stop is strictly below entry; for a short, once it is strictly
                    ' above. Example: entry 100, stop 95 and pivot low 97 give a gap of 2, and 95
                    ' < 100 ends the loop with a 2-point cushion.
                    bDone = CBool(IIf(bLong, IIf(fLoopPrice - fNewStopDiff < fEntryValue, True, False), IIf(fLoopPrice + fNewStopDiff > fEntryValue, True, False)))
                End If

                ' Increment the loop control variable
                lEXTERM_Mult = lPPIndex
            End While

            ' adjust the parameters to no longer have a negative value
            If lEntryRec - CInt(mafParamValue(1)) < 0 Then
                ' When fewer bars precede entry than the ATR period, mnUnit itself is switched to
                ' points. That changes how GetStop, Summary and every later call read parameter 0.
                mnUnit = enuPriceUnit.enuPriceUnitPoints
            End If

            If mnUnit = enuPriceUnit.enuPriceUnitATR And lEntryRec - CInt(mafParamValue(1)) >= 0 Then
                ' the most recent value available at the time of discovery
                fATR = oDP.ATREx(lEntryRec, mafParamValue(1))
                ' An ATR at or beyond ±1E38, or one that is not positive, leaves parameter 0 as it
                ' was.
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    mafParamValue(0) = Math.Round(fNewStopDiff / fATR, 2)
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                ' Percent of entry: a 2-point gap on an entry of 100 gives 100 * 2 / 100 = 2.00.
                mafParamValue(0) = Math.Round(100 * fNewStopDiff / fEntryValue, 2)
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                ' Pips apply only to forex symbols, and the gap is rounded to two places before it
                ' is divided by the pip size. Other symbols fall through to plain points.
                mafParamValue(0) = CSng(Math.Round(fNewStopDiff, 2)) / CSng(oDP.ProfitData.Pip)
            Else
                mafParamValue(0) = Math.Round(fNewStopDiff, 2)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region " GetStop "

    ''' <summary>
    ''' Returns the loss level for a trade entering at lEntryRec and reports, through nPP and fPP,
    ''' the pivot bar and price it was measured from. The pivot is looked up as of lEntryRec - 1, so
    ''' only a pivot known before entry is used. bOK stays False when the lookup returns a negative
    ''' index.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByRef nPP As Integer, ByRef fPP As Single, ByRef bOK As Boolean) As Single
        Dim fAddVal As Single
        Dim fATR As Single
        Dim oDataFinder As COTDPBase
        Dim oPPData As CCalculationsBase
        Dim afParams() As Single = {0}

        bOK = False

        oDataFinder = oDP
        oPPData = oDataFinder.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afParams)
        nPP = oPPData.IntegerData(CShort(IIf(bLong, enuDataIndexType.eIndexForLongs, enuDataIndexType.eIndexForShorts)), lEntryRec - 1)

        If nPP >= 0 Then
            bOK = True
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' If the ATR is unusable, meaning beyond ±1E38 or not positive, the cushion falls
                ' back to 1% of the entry price instead of parameter 0 ATRs.
                fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(1))
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    fAddVal = mafParamValue(0) * fATR
                Else
                    fAddVal = fEntryValue * 0.01F
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                ' Example: an entry of 52 with a 2 percent cushion gives 52 * 2 / 100 = 1.04.
                fAddVal = fEntryValue * mafParamValue(0) / 100
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                fAddVal = mafParamValue(0) * CSng(oDP.ProfitData.Pip)
            Else
                ' Points, and pips on non-forex symbols, use parameter 0 as a raw price distance.
                fAddVal = mafParamValue(0)
            End If
            ' Longs sit below the pivot low and shorts above the pivot high. With a pivot low of
            ' 50 and a cushion of 1.04, the long level is 48.96 before RoundLevel applies the tick
            ' size.
            If bLong Then
                fPP = oDP.Low(nPP)
                Return CStopBase.RoundLevel(fPP - fAddVal, oDP.TickSize)
            Else
                fPP = oDP.High(nPP)
                Return CStopBase.RoundLevel(fPP + fAddVal, oDP.TickSize)
            End If
        End If
    End Function

#End Region

#Region " Plot "

    ''' <summary>
    ''' Draws each trade's stop in two parts: a segment from the pivot bar and price to the stop
    ''' level at the entry bar, then a flat line at that level out to the exit bar or the capped
    ''' bar. A trade with no pivot before entry draws nothing. All segments are collected first and
    ''' handed to the chart in a single call that covers every record.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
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
        Dim nPP As Integer
        Dim fPP As Single
        Dim bOK As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            '-----------------------------------------------------------------------------
            '	PROCESS
            '-----------------------------------------------------------------------------

            If oDP.NumRec <= 0 Then
                ' An empty series draws nothing, matching the guard in CalculateExit.
                Exit Sub
            ElseIf mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' ATR units without a positive ATR period also draw nothing, as in CalculateExit.
                Exit Sub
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
                ' This mapping mirrors CalculateExit, so the drawn level is the one tested there.
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        ' leave fEntryValue as is
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryValue = oDP.Open(nEntryBar)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryValue = oDP.Close(nEntryBar - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLong Then
                            fEntryValue = oDP.Low(nEntryBar - 1)
                        Else
                            fEntryValue = oDP.High(nEntryBar - 1)
                        End If
                End Select

                ' do not plot if the stop is not yet available
                fLevel = GetStop(oDP, oIndicators, bLong, nEntryBar, fEntryValue, nPP, fPP, bOK)
                If bOK Then
                    ' not at the new entry until it occurs
                    Call PlotLine(nPP, fPP, nEntryBar, fLevel, enuExitCalcReset.eUnknown, afXVals, afYVals, anColor, anStyle, nLineCount)
                    ' connect the levels
                    Call PlotLine(nEntryBar, fLevel, nExitBar, fLevel, enuExitCalcReset.eNoReset, afXVals, afYVals, anColor, anStyle, nLineCount)
                End If
                ' update the search parameters
                bSignalFound = oSignals.GetNextTrade(nNextExit, nEntryBar, nExitBar, nNextExit, nNextEntry, fEntryValue, bLong)
            End While

            ' The collected lines are drawn with the configured colour, style and width arrays
            ' across records 0 to NumRec - 1.
            Call PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afXVals, afYVals, anColor, anStyle, nLineCount, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

End Class
