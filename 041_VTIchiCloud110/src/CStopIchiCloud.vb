' Computes, checks and draws a trailing stop that moves only on counter-trend candles: a down
' candle (open above close) for a long, an up candle (open below close) for a short. GetStop turns
' the Stop parameter into a price distance in the chosen unit. CalculateExitEx walks bars from
' entry to find the exit bar, and CalculateParamEx works backwards from a given stop level to the
' Stop parameter. PlotEx repeats the same candle rules for every trade from the signal list to
' draw the stop line. The public overrides only wrap the Ex methods in native-exception logging,
' and all paths share mafParamValue, mnUnit, mnEntryCalcOption and mbUseClosePrice.
Option Strict On
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStopIchiCloud
    Inherits CStopBase

    ''' <summary>
    ''' Stop (default 2) is the distance in the chosen unit. ATR Periods (default 14) is the ATR
    ''' length, used only when the unit is ATR. The single display setting is the stop line that
    ''' PlotEx draws.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Ichi Cloud Stop", "IchiStop", "Trailing stop that moves only on counter-trend candles: for a long, each down candle sets it at the candle low less the stop size.")
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeParameters(2, New String() {"Stop", "ATR Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {2, 14})
        InitializeDisplaySettings(1, New String() {"Stop"})
    End Sub

    ''' <summary>
    ''' Only the unit word differs between cases, and an unrecognised unit prints the bare number.
    ''' If the exception filter catches and logs an error, Summary is never assigned and the
    ''' property returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sException As String = String.Empty
            Try
                Dim sAns As String

                Select Case mnUnit
                Case enuPriceUnit.enuPriceUnitPoints
                    sAns = msName & " with a stop of " & mafParamValue(0).ToString & " points."
                Case enuPriceUnit.enuPriceUnitPercent
                    sAns = msName & " with a stop of " & mafParamValue(0).ToString & " percent."
                Case enuPriceUnit.enuPriceUnitATR
                    sAns = msName & " with a stop of " & mafParamValue(0).ToString & " ATR."
                Case enuPriceUnit.enuPriceUnitPip
                    sAns = msName & " with a stop of " & mafParamValue(0).ToString & " PIP."
                Case Else
                    sAns = msName & " with a stop of " & mafParamValue(0).ToString & "."
                End Select
                Summary = sAns
            Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' All exit work is in CalculateExitEx; this override adds only the exception filter and
    ''' logging around it.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sException As String = String.Empty
        Try
            Call CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to CalculateParamEx, which writes the derived Stop value into mafParamValue(0)
    ''' instead of returning it.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sException As String = String.Empty
        Try
            Call CalculateParamEx(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, bLong)
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Positive when the stop lies on the losing side of entry. A long entry of 100 with a stop of
    ''' 97 gives 3, and a short entry of 100 with a stop of 103 also gives 3. A stop on the other
    ''' side gives a negative cushion, and CalculateParamEx then derives a negative Stop value from
    ''' it.
    ''' </summary>
    Private Function GetCushion(ByVal lEntry As Integer, ByVal lEnd As Integer, ByRef fEntryValue As Single, ByVal fStopLevel As Single, ByVal bLong As Boolean) As Single
        Dim fCushion As Single
        fCushion = CSng(IIf(bLong, fEntryValue - fStopLevel, fStopLevel - fEntryValue))
        GetCushion = fCushion
    End Function

    ''' <summary>
    ''' Converts a Stop value into a price distance. ATR is read at lEntryRec - 1, so the bar passed
    ''' in is excluded: ATR 1.5 with value 2 gives 3.0. An ATR that is not finite and positive falls
    ''' back to 1 percent of fEntryValue; in the per-bar calls, that argument is the candle low or
    ''' high. Pip is used only for forex symbols, and both Pip on other symbols and Points return
    ''' fValue unchanged.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, _
                             ByVal lEntryRec As Integer, _
                             ByVal fEntryValue As Single, _
                             ByVal fValue As Single) As Single
        Dim fAns As Single
        Dim fATR As Single
        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            fATR = oDP.ATRex(lEntryRec - 1, CInt(mafParamValue(1)))
            If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then fAns = fValue * fATR Else fAns = fEntryValue * 0.01F
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fAns = fEntryValue * fValue / 100
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            fAns = fValue * CSng(oDP.ProfitData.Pip)
        Else
            fAns = fValue
        End If
        GetStop = fAns
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sException As String = String.Empty
        Try
            Call PlotEx(oDP, oSignals, oIndicators, oPlot, anLongAdvisor, anShortAdvisor, False, False)
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only index 0 (Stop) is reported adjustable, so ATR Periods is never offered for adjustment.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sException As String = String.Empty
            Try
                ParamAdjustable = (nParamIndex = 0)
            Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
            End Try
        End Get

    End Property
    ''' <summary>
    ''' tExitInfo.nExitBar comes in as the last bar to scan and is overwritten only when the stop is
    ''' hit. On return, bActive shows whether any counter-trend candle occurred, and
    ''' fCurrentLossLevel and fNextLossLevel hold the rounded levels reached.
    ''' </summary>
    Public Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sException As String = String.Empty
        Try
            Dim fH() As Single
            Dim fL() As Single
            Dim fC() As Single
            Dim fHiExit() As Single
            Dim fLoExit() As Single
            Dim fStopLevel As Single
            Dim fCurStop As Single
            Dim lIdx As Integer
            Dim lEndRec As Integer
            Dim fO() As Single

            lEndRec = tExitInfo.nExitBar
            ' The entry price and the ATR both read bar lEntryRec - 1, so an entry on bar 0 is
            ' rejected. ATR mode also needs a positive period.
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            tExitInfo.bActive = False

            fO = oDP.ArrOpen()
            fC = oDP.ArrClose()
            ' With bCloseThruStop, only a close beyond the level counts as a hit; otherwise the
            ' bar's low (long) or high (short) is tested.
            If bCloseThruStop Then
                fHiExit = oDP.ArrClose()
                fLoExit = oDP.ArrClose()
            Else
                fHiExit = oDP.ArrHigh()
                fLoExit = oDP.ArrLow()
            End If

            ' mbUseClosePrice changes only the price the stop trails (close instead of low or
            ' high) and is independent of the hit test chosen above.
            If mbUseClosePrice Then
                fH = oDP.ArrClose()
                fL = oDP.ArrClose()
            Else
                fH = oDP.ArrHigh()
                fL = oDP.ArrLow()
            End If

            ' Picks the reference price for the initial stop, and enuEntry keeps the caller's
            ' fEntryValue. Close and HighLow read the bar before entry, while Open reads the entry
            ' bar itself.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select
            ' The initial distance uses the ATR of the bar before entry. If that ATR is invalid,
            ' it uses 1 percent of the reference price.
            fCurStop = GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(0))

            If bLong Then
                fStopLevel = fEntryValue - fCurStop
                tExitInfo.fCurrentLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                ' Each bar first promotes the level pending from the previous bar, so a tighter
                ' stop is tested only from the bar after the candle that set it. Example: entry
                ' 100 with distance 3 gives 97. A down candle with low 101 and distance 3 gives
                ' 98, which takes effect on the next bar, where a low of 98 or less exits.
                For lIdx = lEntryRec To lEndRec
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    ' No hit is reported until a down candle has set bActive, so before that the
                    ' initial level is never tested. The hitting bar becomes nExitBar.
                    If tExitInfo.bActive AndAlso fLoExit(lIdx) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lIdx
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If
                    ' A down candle is the only event that moves the stop. The first one replaces
                    ' the initial level outright, even if lower, and later ones keep the higher of
                    ' old and new.
                    If fO(lIdx) > fC(lIdx) Then
                        fCurStop = GetStop(oDP, lIdx, fL(lIdx), mafParamValue(0))
                        If tExitInfo.bActive Then
                            fStopLevel = Max(fL(lIdx) - fCurStop, fStopLevel)
                        Else
                            fStopLevel = fL(lIdx) - fCurStop
                        End If
                        tExitInfo.bActive = True
                    End If
                    ' Only a rise above the current level updates the pending level, so the
                    ' reported long stop never moves down. For example, a first down candle giving
                    ' 96 against an initial 97 leaves 97 in place.
                    If fStopLevel > tExitInfo.fCurrentLossLevel Then
                        tExitInfo.fNextLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                    End If
                Next lIdx
            Else
                ' The short side mirrors the long. Up candles trail the stop to high plus
                ' distance, Min keeps it from rising, and a high or close at or above the level
                ' exits.
                fStopLevel = fEntryValue + fCurStop
                tExitInfo.fCurrentLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                For lIdx = lEntryRec To lEndRec
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    If tExitInfo.bActive AndAlso fHiExit(lIdx) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lIdx
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If
                    If fO(lIdx) < fC(lIdx) Then
                        fCurStop = GetStop(oDP, lIdx, fH(lIdx), mafParamValue(0))
                        If tExitInfo.bActive Then
                            fStopLevel = Min(fH(lIdx) + fCurStop, fStopLevel)
                        Else
                            fStopLevel = fH(lIdx) + fCurStop
                        End If
                        tExitInfo.bActive = True
                    End If
                    If fStopLevel < tExitInfo.fCurrentLossLevel Then
                        tExitInfo.fNextLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                    End If
                Next lIdx
            End If
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of GetStop: from a stop level it derives the Stop value and stores it in
    ''' mafParamValue(0). Example: a long entry of 100 with a level of 97 gives a cushion of 3,
    ''' which becomes 2 with ATR 1.5, 3 in Percent, and 3 in Points. If the ATR is not finite and
    ''' positive, the parameter is left as it was.
    ''' </summary>
    Public Sub CalculateParamEx(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sException As String = String.Empty
        Try
            Dim fCushion As Single
            Dim fATR As Single
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            ' These are the same reference-price rules as in CalculateExitEx, so the cushion is
            ' measured from the price the initial stop would be measured from.
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuHighLow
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

            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                fATR = oDP.ATRex(lEntryRec - 1, CInt(mafParamValue(1)))
                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
                    mafParamValue(0) = fCushion / fATR
                    Exit Sub
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                mafParamValue(0) = 100 * fCushion / fEntryValue
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                mafParamValue(0) = fCushion / CSng(oDP.ProfitData.Pip)
            Else
                mafParamValue(0) = fCushion
            End If
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub
    ''' <summary>
    ''' Draws one stop segment per trade in the signal list. bAlwaysAbove forces the short rule
    ''' (stop above price) and bAlwaysBelow the long rule; if both are set, bAlwaysBelow wins
    ''' because it is applied last. Each trade is walked to its end bar from the signals, with no
    ''' hit test.
    ''' </summary>
    Public Sub PlotEx(ByVal oDP As CNSDPBase, _
                ByVal oSignals As CSignalsBase, _
                ByVal oIndicators As CIndicatorLibBase, _
                ByVal oPlot As CSystemPlotBase, _
                ByVal anLongAdvisor() As Short, _
                ByVal anShortAdvisor() As Short, _
        ByVal bAlwaysAbove As Boolean, _
        ByVal bAlwaysBelow As Boolean)

        Dim sException As String = String.Empty
        Try
            Dim fOP() As Single
            Dim fCL() As Single
            Dim fH() As Single
            Dim fL() As Single
            Dim fStops() As Single
            Dim fStopLevel As Single
            Dim fPlotLevel As Single
            Dim fCurStop As Single
            Dim lEndTrade As Integer
            Dim fEntryPrice As Single
            Dim bLongTrade As Boolean
            Dim nDataStart As Integer
            Dim nStartTrade As Integer
            Dim nExit As Integer
            Dim nDir As Integer
            Dim bHasValue As Boolean
            Dim nIdx As Integer

            ' These one-element accumulators are handed to PlotPolyLine for every trade, and
            ' PlotPriceMultiPolyLine draws them at the end.
            Dim nLevels() As Integer = New Integer(0) {}
            Dim nStyles() As Short = New Short(0) {}
            Dim afPoints()() As Single = New Single(0)() {}
            Dim abMask()() As Single = New Single(0)() {}
            Dim nPruneResult As Integer

            ' No data, or an ATR period that is not positive in ATR mode, draws nothing.
            If oDP.NumRec <= 0 Then Exit Sub
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub
            fOP = oDP.ArrOpen()
            fCL = oDP.ArrClose()
            If mbUseClosePrice Then
                fH = oDP.ArrClose()
                fL = oDP.ArrClose()
            Else
                fH = oDP.ArrHigh()
                fL = oDP.ArrLow()
            End If

            'Create array for storing stop values so they can be graphed
            ReDim fStops(oDP.NumRec - 1)

            ' A first trade starting on bar 0 is skipped, because entry lookups read the prior bar.
            bHasValue = oSignals.GetNextTrade(0, nStartTrade, lEndTrade, nExit, nDir, fEntryPrice, bLongTrade)
            If bHasValue And nStartTrade = 0 Then bHasValue = oSignals.GetNextTrade(nExit, nStartTrade, lEndTrade, nExit, nDir, fEntryPrice, bLongTrade)
            If bAlwaysAbove Then bLongTrade = False
            If bAlwaysBelow Then bLongTrade = True

            ' bHasValue starts as "a trade was found". Inside the loop it is reset to mean "a
            ' counter-trend candle has been seen", and at the bottom it is reassigned from
            ' GetNextTrade. A later trade starting at bar 0 also ends the loop.
            Do While bHasValue And nStartTrade > 0
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuClose
                        fEntryPrice = oDP.Close(nStartTrade - 1)
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        fEntryPrice = oDP.Open(nStartTrade)
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        'fEntryPrice set up by signal logic above
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        If bLongTrade Then
                            fEntryPrice = oDP.Low(nStartTrade - 1)
                        Else
                            fEntryPrice = oDP.High(nStartTrade - 1)
                        End If
                End Select

                ' The initial level is rounded to the tick size and stored on the entry bar before
                ' the walk begins.
                fCurStop = GetStop(oDP, nStartTrade, fEntryPrice, mafParamValue(0))
                fStopLevel = CSng(IIf(bLongTrade, fEntryPrice - fCurStop, fEntryPrice + fCurStop))
                fPlotLevel = RoundLevel(fStopLevel, oDP.TickSize)
                fStops(nStartTrade) = fPlotLevel
                bHasValue = False

                'Now add the starting new line segment
                nDataStart = nStartTrade

                ' Each bar stores the level held before its own candle is evaluated, so, as in
                ' CalculateExitEx, a new level shows from the next bar.
                For nIdx = nStartTrade To lEndTrade
                    fStops(nIdx) = fPlotLevel
                    If bLongTrade Then
                        If fOP(nIdx) > fCL(nIdx) Then
                            ' nDataStart moves only while it still equals the entry bar. It
                            ' therefore lands on the first counter-trend candle after the entry
                            ' bar, or stays at the entry bar if none follows, and the drawn
                            ' segment starts there.
                            If nDataStart = nStartTrade Then nDataStart = nIdx
                            fCurStop = GetStop(oDP, nIdx, fL(nIdx), mafParamValue(0))
                            If bHasValue Then
                                fStopLevel = Max(fL(nIdx) - fCurStop, fStopLevel)
                            Else
                                fStopLevel = fL(nIdx) - fCurStop
                            End If
                            bHasValue = True
                        End If
                    Else
                        If fOP(nIdx) < fCL(nIdx) Then
                            If nDataStart = nStartTrade Then nDataStart = nIdx
                            fCurStop = GetStop(oDP, nIdx, fH(nIdx), mafParamValue(0))
                            If bHasValue Then
                                fStopLevel = Min(fH(nIdx) + fCurStop, fStopLevel)
                            Else
                                fStopLevel = fH(nIdx) + fCurStop
                            End If
                            bHasValue = True
                        End If
                    End If

                    ' fPlotLevel moves only toward price: up for longs, down for shorts. After the
                    ' initial level, values are taken without RoundLevel.
                    If (bLongTrade And fStopLevel > fPlotLevel) Or _
                        (Not bLongTrade And fStopLevel < fPlotLevel) Then
                        fPlotLevel = fStopLevel
                    End If
                Next nIdx

                'Plot the data segment from the start of the trade to the last
                Call PlotPolyLine(nDataStart, lEndTrade, fStops, 0, afPoints, abMask, nLevels, nStyles, nPruneResult)

                ' The next search starts from the previous trade's exit bar, and the direction
                ' overrides are applied again to each new trade.
                bHasValue = oSignals.GetNextTrade(nExit, nStartTrade, lEndTrade, nExit, nDir, fEntryPrice, bLongTrade)
                If bAlwaysAbove Then bLongTrade = False
                If bAlwaysBelow Then bLongTrade = True
            Loop

            ' Segments collected across all trades are drawn in one call over the full record
            ' range, using the configured line colour, style and width.
            Call PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afPoints, abMask, nLevels, nStyles, nPruneResult, manLineColor, manLineStyle, manLineWidth)
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub
End Class
