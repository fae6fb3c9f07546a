' Implements a trailing profit stop for one trade at a time. CalculateExit walks the bars after
' entry and waits until price passes a threshold beyond the entry bar. It then ratchets a stop
' behind each bar's low (long) or high (short) and records the bar where exit prices cross it.
' GetStop turns the Threshold and Stop parameters into price distances in points, percent of entry
' value, ATR multiples or forex pips. CalculateParam and CalculateThreshold run that conversion
' backwards to set those parameters from a given price level, and Plot repeats the level
' arithmetic over every trade to draw an initial line and a trailing line. All of them read the
' same parameter array, price unit and entry-calculation option.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class CStopsNSP_TrailingProfit
  Inherits CStopBase

  ''' <summary>
  ''' Parameter slots are fixed by position: 0 Threshold, 1 Stop, 2 ATR period, 3 Maximum Bars, with
  ''' defaults 2, 1, 14 and 0; every other member indexes mafParamValue by these positions.
  ''' </summary>
  Public Sub New()
    InitializeDescription("NSP-31 Trailing Profit Stop", "NSP Trailing Profit", "Once price reaches the threshold past the entry bar, trails the stop a set distance behind the lows (long) or highs (short).")
    InitializeParameters(4, New String() {"Threshold", "Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {2, 1, 14, 0})
    ' Display slot 0 is the trailing line and slot 1 the initial line; Plot passes these indexes
    ' to PlotPolyLine.
    InitializeDisplaySettings(2, New String() {"Trailing Stop", "Initial Stop"})
    InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, True, True, True, INSStops.enuEntryCalcOptions.enuEntry, True)
  End Sub

  ''' <summary>
  ''' Scans from the bar after lEntryRec up to tExitInfo.nExitBar, or to the bar limit, and on a
  ''' stop hit overwrites nExitBar and nSigExit; without a hit nExitBar keeps its incoming value,
  ''' while the threshold, loss levels and active flag are still written.
  ''' </summary>
  Public Overrides Sub CalculateExit(ByVal bLong As Boolean, _
        ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, _
        ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
    Dim sNativeExceptionInfo As String = String.Empty
    Try

      Dim afHighPrice() As Single
      Dim afLowPrice() As Single
      Dim afExitHighPrice() As Single
      Dim afExitLowPrice() As Single
      Dim lBar As Integer
      Dim lLastBar As Integer
      Dim fStop As Single
      Dim fNextLossLevel As Single

      ' Entry bar 0 is rejected because the Close and HighLow entry options read the bar before
      ' entry.
      If lEntryRec <= 0 Then Exit Sub
      ' ATR units need a positive period for ATREx; without one the exit info is left untouched.
      If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      ' When mbActive is set the stop is live from the first bar after entry, without waiting for
      ' the threshold.
      tExitInfo.bActive = mbActive

      If mafParamValue(3) > 0 Then
        ' Example: entry 100, Maximum Bars 5 and incoming exit bar 120 give lLastBar 105; with an
        ' incoming exit bar of 103 the scan stops at 103. A limit of 0 disables the cap.
        If lEntryRec + mafParamValue(3) < tExitInfo.nExitBar Then
          lLastBar = lEntryRec + CInt(mafParamValue(3))
        Else
          lLastBar = tExitInfo.nExitBar
        End If
      Else
        lLastBar = tExitInfo.nExitBar
      End If

      ' With bCloseThruStop only a close through the level counts as a hit; otherwise intrabar
      ' lows and highs do.
      If (bCloseThruStop) Then
        afExitHighPrice = oDP.ArrClose
        afExitLowPrice = oDP.ArrClose
      Else
        afExitHighPrice = oDP.ArrHigh
        afExitLowPrice = oDP.ArrLow
      End If

      ' Threshold and trailing levels follow closes or highs/lows independently of the exit test
      ' chosen above.
      If mbUseClosePrice Then
        afHighPrice = oDP.ArrClose
        afLowPrice = oDP.ArrClose
      Else
        afHighPrice = oDP.ArrHigh
        afLowPrice = oDP.ArrLow
      End If

      ' fEntryValue only feeds GetStop, so it matters for percent units and for the ATR fallback,
      ' not for points or pips.
      Select Case mnEntryCalcOption
        Case INSStops.enuEntryCalcOptions.enuEntry 'Do nothing for Fixed Amount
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

      ' fStop is a price distance computed once at entry and reused unchanged on every bar.
      fStop = Me.GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(1))

      If bLong Then
        ' The threshold is measured from the entry bar's high, not from the entry value; e.g. high
        ' 50.00 with a threshold of 2 points gives 52.00.
        tExitInfo.fThreshold = CStopBase.RoundLevel(afHighPrice(lEntryRec) + GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(0)), oDP.TickSize)
        ' The initial level sits fStop below the entry bar's low: low 49.50 with a stop of 1 point
        ' gives 48.50.
        fNextLossLevel = afLowPrice(lEntryRec) - fStop
        tExitInfo.fCurrentLossLevel = CStopBase.RoundLevel(fNextLossLevel, oDP.TickSize)
        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

        For lBar = lEntryRec + 1 To lLastBar
          ' The level tested on a bar is the one built from the previous bar, so a bar never exits
          ' against a level derived from its own low.
          tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
          If tExitInfo.bActive Then
            ' Only an active stop can exit, and the bar on which activation happens is not tested,
            ' so the earliest exit is the bar after the threshold is reached.
            If afExitLowPrice(lBar) <= tExitInfo.fCurrentLossLevel Then
              tExitInfo.nExitBar = lBar
              tExitInfo.nSigExit = enuStops.enuStopProfitTrail
              Exit For
            End If
          ElseIf Not tExitInfo.bActive Then
            ' Once set, bActive stays True for the rest of the scan because this branch is not
            ' entered again.
            tExitInfo.bActive = (afHighPrice(lBar) >= tExitInfo.fThreshold)
            If tExitInfo.bActive Then
              tExitInfo.nActiveBar = lBar
            End If
          End If
          ' The level ratchets upward even before activation and never moves down. Example:
          ' current 48.50, bar low 50.20 and stop 1 give 49.20, which becomes the next level; a
          ' later low of 49.00 gives 48.00 and is ignored.
          fNextLossLevel = afLowPrice(lBar) - fStop
          If fNextLossLevel > tExitInfo.fCurrentLossLevel Then
            tExitInfo.fNextLossLevel = CStopBase.RoundLevel(fNextLossLevel, oDP.TickSize)
          End If
        Next
      Else
        ' Mirror of the long branch: the threshold lies below the entry bar's low and the initial
        ' level fStop above its high.
        tExitInfo.fThreshold = CStopBase.RoundLevel(afLowPrice(lEntryRec) - GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(0)), oDP.TickSize)
        fNextLossLevel = afHighPrice(lEntryRec) + fStop
        tExitInfo.fCurrentLossLevel = CStopBase.RoundLevel(fNextLossLevel, oDP.TickSize)
        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

        For lBar = lEntryRec + 1 To lLastBar
          tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
          If tExitInfo.bActive Then
            If afExitHighPrice(lBar) >= tExitInfo.fCurrentLossLevel Then
              tExitInfo.nExitBar = lBar
              tExitInfo.nSigExit = enuStops.enuStopProfitTrail
              Exit For
            End If
          ElseIf Not tExitInfo.bActive Then
            tExitInfo.bActive = (afLowPrice(lBar) <= tExitInfo.fThreshold)
            If tExitInfo.bActive Then
              tExitInfo.nActiveBar = lBar
            End If
          End If
          fNextLossLevel = afHighPrice(lBar) + fStop
          ' For shorts the level only moves down; a higher candidate is ignored.
          If fNextLossLevel < tExitInfo.fCurrentLossLevel Then
            tExitInfo.fNextLossLevel = CStopBase.RoundLevel(fNextLossLevel, oDP.TickSize)
          End If
        Next
      End If
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ' Only exceptions the filter accepts are caught here; sNativeExceptionInfo, as handed to the
      ' filter, is appended to the logged stack, and tExitInfo keeps whatever was written before
      ' the failure.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Back-solves the Stop parameter (slot 1) from a given stop price by expressing the distance
  ''' from the entry bar's low (long) or high (short) in the current unit. Example: long, entry low
  ''' 50, fStopLevel 48, percent unit, entry value 40 gives cushion 2 and Stop 5.
  ''' </summary>
  Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, _
    ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Dim afHighPrice() As Single
      Dim afLowPrice() As Single
      Dim fCushion As Single
      Dim fATR As Single

      If lEntryRec <= 0 Then Exit Sub
      ' A non-positive stop price is treated as not set and leaves the parameter unchanged.
      If fStopLevel <= 0 Then Exit Sub
      If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      If mbUseClosePrice Then
        afHighPrice = oDP.ArrClose
        afLowPrice = oDP.ArrClose
      Else
        afHighPrice = oDP.ArrHigh
        afLowPrice = oDP.ArrLow
      End If

      Select Case mnEntryCalcOption
        Case INSStops.enuEntryCalcOptions.enuEntry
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

      If bLong Then
        ' The cushion is positive when the stop lies on the loss side of the entry bar price; a
        ' stop on the other side yields a negative parameter.
        fCushion = GetCushion(lEntryRec, lEndRec, afLowPrice, fStopLevel, bLong)
      Else
        fCushion = GetCushion(lEntryRec, lEndRec, afHighPrice, fStopLevel, bLong)
      End If

      If mnUnit = enuPriceUnit.enuPriceUnitATR Then
        fATR = oDP.ATREx(lEntryRec, mafParamValue(2))
        ' An ATR outside the accepted range, or one that is not positive, leaves the Stop
        ' parameter unchanged instead of being divided by.
        If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
          mafParamValue(1) = fCushion / fATR
        End If
      ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
        ' Percent is relative to the entry value chosen above, matching the percent branch of
        ' GetStop.
        mafParamValue(1) = 100 * fCushion / fEntryValue
      ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
        ' Pip conversion applies only to forex symbols; pip units on other symbols fall through to
        ' raw points, as in GetStop.
        mafParamValue(1) = fCushion / CSng(oDP.ProfitData.Pip)
      Else
        mafParamValue(1) = fCushion
      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ' Same filtered logging as in CalculateExit; because the parameter is assigned last, a
      ' failure leaves it as it was.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Back-solves the Threshold parameter (slot 0) from a target price, measuring from the entry
  ''' value rather than from a bar's high or low. Example: short forex, entry value 1.2000,
  ''' fStopLevel 1.1950 and pip 0.0001 give cushion 0.0050 and Threshold 50.
  ''' </summary>
  Public Overrides Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Dim fCushion As Single
      Dim fATR As Single

      If lEntryRec <= 0 Then Exit Sub
      If fStopLevel <= 0 Then Exit Sub
      If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      Select Case mnEntryCalcOption
        Case INSStops.enuEntryCalcOptions.enuEntry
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

      ' The cushion is positive when fStopLevel lies on the profit side of the entry value.
      fCushion = CSng(IIf(bLong, fStopLevel - fEntryValue, fEntryValue - fStopLevel))

      If mnUnit = enuPriceUnit.enuPriceUnitATR Then
        fATR = oDP.ATREx(lEntryRec, mafParamValue(2))
        If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
          mafParamValue(0) = fCushion / fATR
        End If
      ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
        mafParamValue(0) = 100 * fCushion / fEntryValue
      ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
        mafParamValue(0) = fCushion / CSng(oDP.ProfitData.Pip)
      Else
        mafParamValue(0) = fCushion
      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Signed distance from the price at lEntry to fStopLevel, positive when the stop is below a
  ''' long's price or above a short's.
  ''' </summary>
  Private Function GetCushion(ByVal lEntry As Integer, ByVal lEnd As Integer, ByRef afArray() As Single, ByVal fStopLevel As Single, ByVal bLong As Boolean) As Single
    Return CSng(IIf(bLong, afArray(lEntry) - fStopLevel, fStopLevel - afArray(lEntry)))
  End Function

  ''' <summary>
  ''' Converts a parameter value into a price distance in the current unit and is used for both the
  ''' Stop and the Threshold parameters.
  ''' </summary>
  Private Function GetStop(ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal fValue As Single) As Single
    Dim fStop As Single
    Dim fATR As Single

    If mnUnit = enuPriceUnit.enuPriceUnitATR Then
      fATR = oDP.ATREx(lEntryRec, mafParamValue(2))
      ' Example: a value of 2 with ATR 1.5 gives a distance of 3.0.
      If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then
        fStop = fValue * fATR
      Else
        ' An ATR outside the accepted range, or not positive, falls back to 1% of the entry value,
        ' so a distance is still returned.
        fStop = fEntryValue * 0.01F
      End If
    ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
      ' Example: entry value 200 with a value of 1.5 gives 3.0.
      fStop = fEntryValue * fValue / 100
    ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
      fStop = fValue * CSng(oDP.ProfitData.Pip)
    Else
      fStop = fValue
    End If

    Return fStop
  End Function

  ''' <summary>
  ''' Draws each trade from oSignals as an initial-stop line from entry to the bar where the trigger
  ''' is reached, then a trailing line on to the exit bar. Here afExitHighPrice and afExitLowPrice
  ''' are per-bar buffers for the trailing and initial lines, not exit prices.
  ''' </summary>
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
        ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
    Dim sNativeExceptionInfo As String = String.Empty
    Try

      Dim afHighPrice() As Single
      Dim afLowPrice() As Single
      Dim afExitHighPrice() As Single
      Dim afExitLowPrice() As Single
      Dim lEntryBar As Integer
      Dim lExitBar As Integer
      Dim lBar As Integer
      Dim lTrailStartBar As Integer
      Dim lPivot As Integer
      Dim lNextPivot As Integer
      Dim bLong As Boolean
      Dim fEntryPrice As Single
      Dim fStop As Single
      Dim fTriggerPrice As Single
      Dim fNextLossLevel As Single
      Dim fCurrentLossLevel As Single
      Dim afXPrice()() As Single
      Dim afYPrice()() As Single
      Dim alValues() As Integer
      Dim anStyles() As Short
      Dim alGroupIndex As Integer
      Dim bReturn As Boolean

      If oDP.NumRec <= 0 Then Exit Sub
      If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      If mbUseClosePrice Then
        afHighPrice = oDP.ArrClose
        afLowPrice = oDP.ArrClose
      Else
        afHighPrice = oDP.ArrHigh
        afLowPrice = oDP.ArrLow
      End If

      ' The buffers span every record, so the levels of all trades share one pair of arrays
      ' indexed by bar.
      ReDim afExitHighPrice(oDP.NumRec - 1)
      ReDim afExitLowPrice(oDP.NumRec - 1)

      ' Get next long/short trade in the price array (oSignals is sorted by bar #)
      '
      bReturn = oSignals.GetNextTrade(0, lEntryBar, lExitBar, lNextPivot, lPivot, fEntryPrice, bLong)
      ' A first trade at entry bar 0 is skipped because bar lEntryBar - 1 is read.
      If bReturn And lEntryBar = 0 Then bReturn = oSignals.GetNextTrade(lNextPivot, lEntryBar, lExitBar, lNextPivot, lPivot, fEntryPrice, bLong)
      ' The loop ends at the first trade with entry bar 0 or when no trades remain.
      Do While bReturn And lEntryBar > 0
        ' Reset for each trade; 0 means the trigger has not been reached yet.
        lTrailStartBar = 0

        If mafParamValue(3) > 0 Then
          ' A longer trade is plotted only up to the bar limit, as CalculateExit scans it.
          If lExitBar > lEntryBar + mafParamValue(3) Then lExitBar = lEntryBar + CInt(mafParamValue(3))
        End If

        Select Case mnEntryCalcOption
          Case INSStops.enuEntryCalcOptions.enuEntry
            'Do nothing for Fixed Amount
          Case INSStops.enuEntryCalcOptions.enuOpen
            fEntryPrice = oDP.Open(lEntryBar)
          Case INSStops.enuEntryCalcOptions.enuClose
            fEntryPrice = oDP.Close(lEntryBar - 1)
          Case INSStops.enuEntryCalcOptions.enuHighLow
            If bLong Then
              fEntryPrice = oDP.Low(lEntryBar - 1)
            Else
              fEntryPrice = oDP.High(lEntryBar - 1)
            End If
        End Select

        'CALCULATE STOP AMOUNT OR PERCENT FROM ENTRY PRICE
        '
        fStop = GetStop(oDP, lEntryBar, fEntryPrice, mafParamValue(1))

        'CALCULATE TRIGGER PRICE
        '
        fTriggerPrice = CSng(IIf(bLong, afHighPrice(lEntryBar) + GetStop(oDP, lEntryBar, fEntryPrice, mafParamValue(0)), afLowPrice(lEntryBar) - GetStop(oDP, lEntryBar, fEntryPrice, mafParamValue(0))))

        'CALCULATE INITIAL STOP PRICE AND LEVEL
        '
        fNextLossLevel = CSng(IIf(bLong, afLowPrice(lEntryBar) - fStop, afHighPrice(lEntryBar) + fStop))
        ' Loss levels are rounded with the tick size, while the trigger price is compared
        ' unrounded.
        fCurrentLossLevel = CStopBase.RoundLevel(fNextLossLevel, oDP.TickSize)

        'Save initial stop price and level in the Price arrays so levels can be
        'plotted later (when entry and exit bar are known)
        '
        afExitLowPrice(lEntryBar) = fCurrentLossLevel

        'PROCESS STOPS ON NEW BARS AFTER ENTRY
        '
        For lBar = lEntryBar + 1 To lExitBar
          ' With mbActive set, trailing starts on the first bar after entry; the lTrailStartBar
          ' check keeps the first trigger bar from being overwritten.
          If ((bLong And afHighPrice(lBar) >= fTriggerPrice) Or (Not bLong And afLowPrice(lBar) <= fTriggerPrice) Or mbActive) And lTrailStartBar <= 0 Then lTrailStartBar = lBar 'The first bar we have reached the trigger price

          'For bars after the bar in the price array we set in previous loop to trail the stop,
          'keep setting the stop and save it in the Price array for plotting later.
          '
          If lTrailStartBar > 0 Then
            'Set prices for plotting later.
            afExitHighPrice(lBar) = fCurrentLossLevel
          End If

          'Save stop level in the Price arrays so levels can be
          'plotted later (when entry and exit bar are known)
          '
          afExitLowPrice(lBar) = fCurrentLossLevel

          'Calculate next new stop and set current stop to it.
          '
          fNextLossLevel = CStopBase.RoundLevel(CSng(IIf(bLong, afLowPrice(lBar) - fStop, afHighPrice(lBar) + fStop)), oDP.TickSize)
          ' This is the same one-way ratchet as in CalculateExit, but the level is stored before
          ' it moves, so each bar shows the level carried in from the previous bar.
          If (bLong And (fNextLossLevel > fCurrentLossLevel)) Or (Not bLong And (fNextLossLevel < fCurrentLossLevel)) Or lBar = lEntryBar Then
            fCurrentLossLevel = fNextLossLevel
          End If
        Next

        ' Without a trigger the initial line runs to the exit bar and the trailing segment shrinks
        ' to that single bar.
        If lTrailStartBar = 0 Then lTrailStartBar = lExitBar

        ' Segments for all trades are collected in afXPrice, afYPrice, alValues and anStyles and
        ' are drawn together only after the loop.
        modStops.PlotPolyLine(lEntryBar, lTrailStartBar, afExitLowPrice, 1, afXPrice, afYPrice, alValues, anStyles, alGroupIndex)

        'PLOT TRAILING STOP AFTER TRIGGER HIT
        '
        If lTrailStartBar > 0 Then
          modStops.PlotPolyLine(lTrailStartBar, lExitBar, afExitHighPrice, 0, afXPrice, afYPrice, alValues, anStyles, alGroupIndex)
        End If

        'Get next long/short trade in the price array (plotprice or oSignals is sorted by bar #)
        bReturn = oSignals.GetNextTrade(lNextPivot, lEntryBar, lExitBar, lNextPivot, lPivot, fEntryPrice, bLong)
      Loop

      'PLOT ALL VALUES IN THE PRICE ARRAYS THAT ARE NON ZERO
      '
      modStops.PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afXPrice, afYPrice, alValues, anStyles, alGroupIndex, manLineColor, manLineStyle, manLineWidth)
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the text from the raw Threshold and Stop values; for a unit outside the four listed,
  ''' sSummary is never assigned and Nothing is returned.
  ''' </summary>
  Public Overrides ReadOnly Property Summary() As String
    Get
      Dim sNativeExceptionInfo As String = String.Empty
      Try
        Dim sSummary As String
        Select Case mnUnit
          Case enuPriceUnit.enuPriceUnitPoints
            sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString() & " points, and a stop of " & mafParamValue(1).ToString() & " points."
          Case enuPriceUnit.enuPriceUnitPercent
            sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString() & " percent, and a stop of " & mafParamValue(1).ToString() & " percent."
          Case enuPriceUnit.enuPriceUnitATR
            sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString() & " ATR, and a stop of " & mafParamValue(1).ToString() & " ATR."
          Case enuPriceUnit.enuPriceUnitPip
            sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString() & " PIP, and a stop of " & mafParamValue(1).ToString() & " PIP."
        End Select
        Return sSummary
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
      End Try
    End Get
  End Property

  Default Public Overrides ReadOnly Property ParamAdjustable(nParamIndex As Integer) As Boolean
    Get
      Dim sNativeExceptionInfo As String = String.Empty
      Try
        ' Only the Threshold slot is reported as adjustable; Stop, ATR Period and Maximum Bars are
        ' not.
        Return If(nParamIndex = 0, True, False)
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
      End Try
    End Get
  End Property
End Class
