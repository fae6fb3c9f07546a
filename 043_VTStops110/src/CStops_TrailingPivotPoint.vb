' Implements a trailing stop that sits a cushion beyond the most recent pivot of the chosen term,
' below pivot lows for longs and above pivot highs for shorts, and that only moves toward price.
' GetPivot fetches a per-bar pivot index array from the data's pivot-point calculation, GetPrice
' turns an index into a price, and GetStop converts the cushion parameter into a price distance by
' unit. CalculateExit walks the bars from entry and sets the exit on the first bar that crosses
' the level. CalculateParam runs the reverse, deriving a cushion from a given stop level. Plot
' draws the zig zag, and PlotPivotPoints draws each trade's stepped stop line.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class CStops_TrailingPivotPoint

   Inherits CStopBase
   Public Sub New()
      InitializeDescription(CStopsLib.gnLibraryID, "Trailing Pivot Point", "Trailing Pivot", "Trails the stop a cushion beyond each newer pivot of the chosen term.")
      ' Parameter 0 is the cushion in the configured unit, parameter 1 is the ATR period used only
      ' when the unit is ATR, and parameter 2 is a bar limit where 0 means no limit.
      InitializeParameters(3, New String() {"Cushion", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {0, 14, 0})
      ' PlotPivotPoints passes 0 to PlotLine for horizontal stop segments and 1 for vertical
      ' steps, and the zig zag is drawn with the settings at index 2.
      InitializeDisplaySettings(3, New String() {"Stop", "Step", "Zig Zag"})
      InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, enuTerm.enuTermMedium, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
   End Sub


   Public Overrides ReadOnly Property Summary() As String
      Get
         Dim sDesc As String = String.Empty

         Try
            Dim sOut As String
            Dim sTerm As String

            ' A term value outside the three cases still produces a summary, with ? in place of
            ' the term name.
            Select Case mnTerm
               Case enuTerm.enuTermShort
                  sTerm = "short Term"
               Case enuTerm.enuTermMedium
                  sTerm = "medium Term"
               Case enuTerm.enuTermLong
                  sTerm = "long Term"
               Case Else
                  sTerm = "? Term"
            End Select

            ' A unit without its own case prints the number with no unit word.
            Select Case mnUnit
               Case enuPriceUnit.enuPriceUnitPoints
                  sOut = "Trailing Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " points."
               Case enuPriceUnit.enuPriceUnitPercent
                  sOut = "Trailing Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " percent."
               Case enuPriceUnit.enuPriceUnitATR
                  sOut = "Trailing Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " ATR."
               Case enuPriceUnit.enuPriceUnitPip
                  sOut = "Trailing Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " PIPs."
               Case Else
                  sOut = "Trailing Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & "."
            End Select

            Summary = sOut

         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
         End Try

      End Get
   End Property

   Public Overloads Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
      Get
         Dim sDesc As String = String.Empty

         Try
            ' Only the cushion may be adjusted; the ATR period and the bar limit report False.
            ParamAdjustable = (nParamIndex = 0)

         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
         End Try

      End Get
   End Property


   ''' <summary>
   ''' The exit bar in tExitInfo moves only when a bar crosses the level, and the levels reached are
   ''' left in fCurrentLossLevel and fNextLossLevel for the caller.
   ''' </summary>
   Public Overloads Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)

      Dim sDesc As String = String.Empty

      Try
         Dim afClose() As Single
         Dim afBarHigh() As Single
         Dim afBarLow() As Single
         Dim nReversal() As Integer
         Dim nLastReversal As Integer
         Dim lStopQualifier As Integer
         Dim nCurrentExit As Integer
         Dim afBarStopHigh() As Single
         Dim afBarStopLow() As Single
         Dim afCalculatedStopLevels() As Single
         Dim fStop As Single
         Dim fRawStopLevel As Single


         ReDim afCalculatedStopLevels(0)
         afCalculatedStopLevels(0) = 0

         ' Entry must come after record 0, because the starting pivot, the entry options and the
         ' ATR all read the bar before entry.
         If (lEntryRec <= 0) Then
            Exit Sub
         End If

         ' An ATR cushion with no positive period cannot be sized, so the stop stays inactive and
         ' tExitInfo is untouched.
         If (mafParamValue(1) <= 0& AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR) Then
            Exit Sub
         End If

         ' enuEntry keeps the value passed in. The other options replace it from the
         ' bars around entry.
         Select Case mnEntryCalcOption
            Case INSStops.enuEntryCalcOptions.enuEntry
               'so nothing.  use the real fill price.

            Case INSStops.enuEntryCalcOptions.enuEntry
               'use the stop price
            Case INSStops.enuEntryCalcOptions.enuOpen
               fEntryValue = oDP.Open(lEntryRec)


            Case INSStops.enuEntryCalcOptions.enuClose
               fEntryValue = oDP.Close(lEntryRec - 1)

            Case INSStops.enuEntryCalcOptions.enuHighLow
               If (bLong) Then
                  fEntryValue = oDP.Low(lEntryRec - 1)
               Else
                  fEntryValue = oDP.High(lEntryRec - 1)
               End If
         End Select

         ' From here the stop is active; both levels start at 0, and for positive prices a long
         ' bar cannot reach a 0 level, so no exit occurs until a pivot sets one.
         tExitInfo.bActive = True
         tExitInfo.fCurrentLossLevel = 0
         tExitInfo.fNextLossLevel = 0


         '  Load in the Blue Pivot Point values to measure the stop from
         nLastReversal = -1
         afClose = oDP.ArrClose
         '  Find the point in the arrReverse where the price reversed.

         GetPivot(oDP, nReversal, bLong)

         'This is used to protect against the last pivot
         'having no subsequent qualifying pivot.  If we base
         'the stop on a weak pivot, the entire move would be exited
         'on the first bar leaving the likelihood that we
         'broke a continuing trend
         If (mafParamValue(2) > 0) Then

            ' With entry at 100, a limit of 20 and a held exit at 150, the loop stops at 120; with
            ' a held exit at 110 it stops at 110, because entry plus limit is not below it.
            If (lEntryRec + mafParamValue(2) < tExitInfo.nExitBar) Then
               lStopQualifier = lEntryRec + CInt(mafParamValue(2))
            Else
               lStopQualifier = tExitInfo.nExitBar

            End If
         Else
            lStopQualifier = tExitInfo.nExitBar


         End If

         ' With close-through set, only a close beyond the level triggers the stop; otherwise the
         ' bar's low for longs or high for shorts is tested.
         If (bCloseThruStop) Then
            afBarStopHigh = oDP.ArrClose
            afBarStopLow = oDP.ArrClose
         Else
            afBarStopHigh = oDP.ArrHigh
            afBarStopLow = oDP.ArrLow

         End If


         'This does not need to go into the main loop
         'since it is set on entry bar and is invariant of any symbol values
         'cushion and multiplier will be relative to entry price
         fStop = GetStop(oDP, lEntryRec, fEntryValue)

         'MAIN LONG LOOP

         If (bLong) Then

            afBarHigh = oDP.ArrLow


            ' The starting level comes from the pivot referenced by the bar before entry; for
            ' example, a pivot low of 50 with a cushion of 1 gives 49, while a price of 0 or less
            ' ends the calculation with no exit set.
            If (nReversal(lEntryRec) <> -1) Then
               tExitInfo.fCurrentLossLevel = GetPrice(oDP, nReversal(lEntryRec - 1), True)
               If (tExitInfo.fCurrentLossLevel > 0) Then

                  tExitInfo.fCurrentLossLevel = RoundLevel(tExitInfo.fCurrentLossLevel - fStop, oDP.TickSize)
               Else
                  Exit Sub
               End If
            End If

            ' Levels pass through fNextLossLevel, so a level raised on one bar is first tested on
            ' the next bar, not on the bar that produced it.
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            For nCurrentExit = lEntryRec To lStopQualifier
               tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

               ' Only pivots newer than the one in effect at entry can move the stop, and the hit
               ' test runs before any raise, so each bar is judged against the level it started
               ' with.
               If nReversal(nCurrentExit) > nReversal(lEntryRec) Then
                  'We have a valid ZZ


                  If (afBarStopLow(nCurrentExit) <= tExitInfo.fCurrentLossLevel) Then
                     tExitInfo.nExitBar = nCurrentExit
                     tExitInfo.nSigExit = enuStops.enuStopTrailPivot
                     Exit Sub
                  End If

                  If (nReversal(nCurrentExit) > nLastReversal) Then

                     fRawStopLevel = (GetPrice(oDP, nReversal(nCurrentExit), True) - fStop)

                     ' With the level at 49 and a cushion of 1, a new pivot low at 52 gives 51 and
                     ' is taken, while one at 48.5 gives 47.5 and is ignored.
                     If (fRawStopLevel >= tExitInfo.fCurrentLossLevel) Then
                        'a higher pivot low always has a higher stop.
                        tExitInfo.fNextLossLevel = RoundLevel(fRawStopLevel, oDP.TickSize)
                        nLastReversal = nReversal(nCurrentExit)
                     End If

                  End If

               Else

                  ' Bars with no newer pivot still test the held level, so the stop can trigger
                  ' between pivots.
                  If (afBarStopLow(nCurrentExit) <= tExitInfo.fCurrentLossLevel) Then
                     tExitInfo.nExitBar = nCurrentExit
                     tExitInfo.nSigExit = enuStops.enuStopTrailPivot
                     Exit Sub
                  End If
               End If

            Next

            ' The long branch returns here, so the logic below runs only for shorts.
            Exit Sub
         End If


         'MAIN Short LOOP
         '-------------------------------------------------------
         afBarLow = oDP.ArrHigh

         ' Shorts mirror the long logic using pivot highs plus the cushion, and their stop only
         ' moves down.
         If (nReversal(lEntryRec) <> -1) Then
            tExitInfo.fCurrentLossLevel = GetPrice(oDP, nReversal(lEntryRec - 1), False)

            If (tExitInfo.fCurrentLossLevel > 0) Then
               tExitInfo.fCurrentLossLevel = RoundLevel(tExitInfo.fCurrentLossLevel + fStop, oDP.TickSize)
            Else
               Exit Sub
            End If
         End If

         tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

         For nCurrentExit = lEntryRec To lStopQualifier
            ' Run the loop to find the new stop loss level and T-E Bar
            tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
            If nReversal(nCurrentExit) > nReversal(lEntryRec) Then
               ' We have a valid ZZ
               If (tExitInfo.fCurrentLossLevel > 0 AndAlso afBarStopHigh(nCurrentExit) >= tExitInfo.fCurrentLossLevel) Then
                  tExitInfo.nExitBar = nCurrentExit
                  tExitInfo.nSigExit = enuStops.enuStopTrailPivot
                  Exit Sub
               End If

               If (nReversal(nCurrentExit) > nLastReversal) Then

                  fRawStopLevel = (GetPrice(oDP, nReversal(nCurrentExit), False) + fStop)

                  ' While the level is still 0, the first newer pivot sets it outright; after
                  ' that, only a level at or below the current one is accepted.
                  If (fRawStopLevel <= tExitInfo.fCurrentLossLevel OrElse tExitInfo.fCurrentLossLevel = 0) Then
                     'a higher pivot high always has a lower stop.
                     tExitInfo.fNextLossLevel = RoundLevel(fRawStopLevel, oDP.TickSize)
                     nLastReversal = nReversal(nCurrentExit)
                  End If

               End If

            Else

               If (tExitInfo.fCurrentLossLevel > 0 AndAlso afBarStopHigh(nCurrentExit) >= tExitInfo.fCurrentLossLevel) Then
                  tExitInfo.nExitBar = nCurrentExit
                  tExitInfo.nSigExit = enuStops.enuStopTrailPivot
                  Exit Sub
               End If
            End If

         Next

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
      End Try

   End Sub


   Private Sub GetPivot(ByVal oDP As CNSDPBase, ByRef anZZ() As Integer, ByVal bLong As Boolean)

      Dim oCalc As CCalculationsBase
      Dim afEmpty(0) As Single

      oCalc = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afEmpty)
      ' Index 1 is taken for longs and 0 for shorts, the same split that Plot uses for nReversal
      ' and nPivot.
      anZZ = oCalc.ArrayIntegerData(CShort(IIf(bLong, 1, 0)))

   End Sub

   Private Function GetPrice(ByVal oDP As CNSDPBase, ByVal nZZ As Integer, ByVal bLong As Boolean) As Single

      Dim afBarLow() As Single
      Dim afBarHigh() As Single

      ' A negative index returns Nothing, which as a Single is 0, and callers treat a price of 0
      ' or less as no pivot.
      If (nZZ >= 0) Then

         If (mbUseClosePrice) Then
            afBarHigh = oDP.ArrClose
            afBarLow = oDP.ArrClose

         Else
            afBarHigh = oDP.ArrHigh
            afBarLow = oDP.ArrLow

         End If

         ' Longs measure from the pivot bar's low and shorts from its high, or from the close for
         ' both when mbUseClosePrice is set.
         Return CType(IIf(bLong, afBarLow(nZZ), afBarHigh(nZZ)), Single)
      End If

      Return Nothing

   End Function

   ''' <summary>
   ''' Works back from a given stop level to the cushion that would produce it, and writes that
   ''' cushion into mafParamValue(0) in the current unit; fStopLevel itself is not assigned.
   ''' </summary>
   Public Overloads Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)

      Dim sDesc As String = String.Empty

      Try
         Dim anZZ() As Integer
         Dim fATR As Single
         Dim fCushion As Single

         If (lEntryRec <= 0) Then
            Exit Sub
         End If

         If (mafParamValue(1) <= 0& AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR) Then
            Exit Sub
         End If

         GetPivot(oDP, anZZ, bLong)

         ' Without a pivot on the bar before entry there is no distance to measure, so the cushion
         ' keeps its old value.
         If (anZZ(lEntryRec - 1) < 0) Then
            'no pivot exists
            Exit Sub
         End If

         Select Case mnEntryCalcOption
            Case INSStops.enuEntryCalcOptions.enuEntry
               'so nothing.  use the real fill price.

            Case INSStops.enuEntryCalcOptions.enuEntry
               'use the stop price
            Case INSStops.enuEntryCalcOptions.enuOpen
               fEntryValue = oDP.Open(lEntryRec)


            Case INSStops.enuEntryCalcOptions.enuClose
               fEntryValue = oDP.Close(lEntryRec - 1)

            Case INSStops.enuEntryCalcOptions.enuHighLow
               If (bLong) Then
                  fEntryValue = oDP.Low(lEntryRec - 1)
               Else
                  fEntryValue = oDP.High(lEntryRec - 1)
               End If
         End Select

         ' GetCushion returns the largest pivot-to-stop distance, so the derived cushion is the
         ' one that places that pivot's stop exactly at fStopLevel.
         fCushion = GetCushion(oDP, anZZ, fStopLevel, lEntryRec, lEndRec, bLong)

         If (mnUnit = enuPriceUnit.enuPriceUnitATR) Then

            fATR = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
         Else
            If (mnUnit = enuPriceUnit.enuPriceUnitPercent) Then
               ' For example, an entry at 100 with a distance of 2 gives a percent cushion of 2;
               ' in pips, a distance of 0.002 with a pip of 0.0001 gives 20.
               mafParamValue(0) = 100 * fCushion / fEntryValue
            ElseIf (mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Then

               mafParamValue(0) = fCushion / CSng(oDP.ProfitData.Pip)

            Else

               mafParamValue(0) = fCushion
            End If
            ' Every non-ATR unit returns here, so only the ATR unit reaches the range check below.
            Exit Sub
         End If

         ' The ATR is used only inside the ±1E38 bounds and only when it is positive, otherwise
         ' the parameter keeps its old value; for example, a distance of 3 with an ATR of 1.5 sets
         ' the cushion to 2.
         If (fATR > -10 ^ 38 And fATR < 10 ^ 38) Then

            If (fATR > 0) Then
               mafParamValue(0) = fCushion / fATR
            End If

         Else
            Exit Sub
         End If

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
      End Try

   End Sub

   Private Function GetCushion(ByVal oDP As CNSDPBase, ByVal anZZ() As Integer, ByVal fStopLevel As Single, ByVal lEntry As Integer, ByVal lEnd As Integer, ByVal bLong As Boolean) As Single

      Dim fPrice As Single
      Dim fMaxDistance As Single
      Dim fDistance As Single
      Dim lIdx As Integer
      Dim lMaxPP As Integer

      ' The entry pivot is read from the bar before entry, and when there is none the function
      ' returns 0.
      fPrice = GetPrice(oDP, anZZ(lEntry - 1), bLong)

      If (fPrice <= 0) Then
         Exit Function
      End If

      ' The distance is signed, so a stop on the wrong side of the pivot is negative: a long pivot
      ' low of 95 with a stop of 93 gives 2, and with a stop of 96 gives -1.
      fMaxDistance = IIf(bLong, fPrice - fStopLevel, fStopLevel - fPrice)

      For lIdx = lEntry To lEnd


         ' Only pivots newer than the one at entry are considered, and lMaxPP, starting at 0,
         ' moves only when a pivot gives a larger distance.
         If (anZZ(lIdx) > anZZ(lEntry) And anZZ(lIdx) > lMaxPP) Then

            fPrice = GetPrice(oDP, anZZ(lIdx), bLong)

            fDistance = CType(IIf(bLong, fPrice - fStopLevel, fStopLevel - fPrice), Single)

            If (fDistance > fMaxDistance) Then
               fMaxDistance = fDistance
               lMaxPP = anZZ(lIdx)
            End If
         End If

      Next

      Return fMaxDistance

   End Function

   ''' <summary>
   ''' Returns the cushion as a price distance; for example, 2 ATR with an ATR of 1.5 is 3, and 2
   ''' percent of an entry at 100 is 2.
   ''' </summary>
   Private Function GetStop(ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single

      Dim fATR As Single


      If (mnUnit = enuPriceUnit.enuPriceUnitATR) Then

         fATR = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
         ' When the ATR is out of bounds or not positive, the cushion falls back to 1 percent of
         ' the entry value, for example 1.0 for an entry at 100.
         If (fATR > -10 ^ 38 And fATR < 10 ^ 38 And fATR > 0) Then

            Return mafParamValue(0) * fATR

         Else

            Return fEntryValue * 0.01F
         End If

      ElseIf (mnUnit = enuPriceUnit.enuPriceUnitPercent) Then

         Return fEntryValue * mafParamValue(0) / 100

      ElseIf (mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Then

         Return mafParamValue(0) * CSng(oDP.ProfitData.Pip)


      End If

      ' Points, and any unit not handled above, use the parameter unchanged as a price distance.
      Return mafParamValue(0)

   End Function

   ''' <summary>
   ''' Pivots are drawn over the whole chart first, and then each trade from the signal file gets
   ''' its own stepped stop line.
   ''' </summary>
   Public Overloads Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)

      Dim sDesc As String = String.Empty

      Try
         Dim afClose() As Single
         Dim afBarHigh() As Single
         Dim afBarLow() As Single
         Dim afPriceHigh() As Single
         Dim afPriceLow() As Single
         Dim afPrice() As Single
         Dim nPivot() As Integer
         Dim nReversal() As Integer
         Dim lBar As Integer
         Dim bLong As Boolean
         Dim lEntryBar As Integer
         Dim fEntryValue As Single
         Dim bTradeExists As Boolean
         Dim lExitBar As Integer
         Dim lUnused As Integer

         ' afPrice is a one-element array handed to the pivot calculation request, as GetPivot
         ' does with afEmpty.
         ReDim afPrice(0)
         afPrice(0) = 0


         If (oDP.NumRec <= 0) Then
            Exit Sub
         End If

         If (mafParamValue(1) <= 0& AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR) Then
            Exit Sub
         End If


         With CType(oDP, COTDPBase)
            Dim oCalc As CCalculationsBase

            oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afPrice)
            ' Set 1 is drawn for long trades and set 0 for short trades, matching GetPivot.
            nReversal = oCalc.ArrayIntegerData(1)
            nPivot = oCalc.ArrayIntegerData(0)

            afClose = oDP.ArrClose

            afBarHigh = oDP.ArrHigh
            afBarLow = oDP.ArrLow

            If (mbUseClosePrice) Then
               afPriceHigh = oDP.ArrClose
               afPriceLow = oDP.ArrClose

            Else
               afPriceHigh = oDP.ArrHigh
               afPriceLow = oDP.ArrLow

            End If


         End With


         ' Plot the Pivot Point here......
         modStops.PlotPriceZigZag(oDP, oIndicators, oPlot, mnTerm, 0&, 0, oDP.NumRec - 1, manLineColor(2), manLineStyle(2), manLineWidth(2))

         bTradeExists = oSignals.GetNextTrade(0, lEntryBar, lExitBar, lBar, lUnused, fEntryValue, bLong)
         ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
         ' rather than ending the walk, since the stop reads the bar before entry.
         If bTradeExists And lEntryBar = 0 Then bTradeExists = oSignals.GetNextTrade(lBar, lEntryBar, lExitBar, lBar, lUnused, fEntryValue, bLong)
         Do While (bTradeExists And lEntryBar > 0)

            ' The bar limit shortens the drawn span in the same way CalculateExit limits its loop;
            ' for example, entry 100, limit 20 and exit 150 draw only to bar 120.
            If (mafParamValue(2) > 0) AndAlso (lExitBar > lEntryBar + mafParamValue(2)) Then
               lExitBar = lEntryBar + CInt(mafParamValue(2))
            End If

            ' The entry value is rebuilt with the same options as in CalculateExit, so the plotted
            ' cushion matches the computed one.
            Select Case mnEntryCalcOption
               Case INSStops.enuEntryCalcOptions.enuEntry
                  'so nothing.  use the real fill price.

               Case INSStops.enuEntryCalcOptions.enuEntry
                  'use the stop price
               Case INSStops.enuEntryCalcOptions.enuOpen
                  fEntryValue = oDP.Open(lEntryBar)


               Case INSStops.enuEntryCalcOptions.enuClose
                  fEntryValue = oDP.Close(lEntryBar - 1)

               Case INSStops.enuEntryCalcOptions.enuHighLow
                  If (bLong) Then
                     fEntryValue = oDP.Low(lEntryBar - 1)
                  Else
                     fEntryValue = oDP.High(lEntryBar - 1)
                  End If
            End Select

            If bLong Then
               PlotPivotPoints(oDP, oIndicators, oPlot, nReversal, afClose, afBarHigh, afBarLow, bLong, lEntryBar, fEntryValue, lExitBar)
            Else
               PlotPivotPoints(oDP, oIndicators, oPlot, nPivot, afClose, afBarHigh, afBarLow, bLong, lEntryBar, fEntryValue, lExitBar)
            End If

            ' Each search resumes from lBar as returned for the previous trade.
            bTradeExists = oSignals.GetNextTrade(lBar, lEntryBar, lExitBar, lBar, lUnused, fEntryValue, bLong)
         Loop

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Draws one trade's stop from entry to lExitRec as horizontal segments at each level, with
   ''' vertical steps where a newer pivot improves the level.
   ''' </summary>
   Private Sub PlotPivotPoints(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByRef anZZ() As Integer, ByRef afDPClose() As Single, _
   ByRef afDPHigh() As Single, ByRef afDPLow() As Single, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal lExitRec As Integer)

      '   ThisBar: 1) better the the last valid PP
      '            2) not worse than the last PP ONLY a better level is created for equals and backwards

      '            3)not past the current bar
      'a bad pivot counts once but not twice.

      '            4) does not even enter the process if the PP is not a valid pp in the direction oof the trade

      Dim afLine()() As Single
      Dim afDate()() As Single
      Dim anColor() As Integer
      Dim anWidth() As Short
      Dim bPlotted As Boolean
      Dim lIdxL As Integer
      Dim lLastPPIdx As Integer
      Dim fRawLevel As Single
      Dim fLastLevel As Single
      Dim fFirstLevel As Single
      Dim fStop As Single
      Dim lPlotIndex As Integer


      ' lLastPPIdx holds the bar whose pivot set the current level, and it starts at the entry
      ' bar.
      lLastPPIdx = lEntryRec

      ' The opening level here uses the pivot in effect on the entry bar itself.
      If (anZZ(lLastPPIdx) > -1) Then
         'there is a valid entry PP
         If (bLong) Then
            fLastLevel = RoundLevel(afDPLow(anZZ(lLastPPIdx)) - GetStop(oDP, lEntryRec, fEntryValue), oDP.TickSize)
         Else
            fLastLevel = RoundLevel(afDPHigh(anZZ(lLastPPIdx)) + GetStop(oDP, lEntryRec, fEntryValue), oDP.TickSize)
         End If
      End If

      ' The cushion depends only on entry data, so it is computed once for the whole trade.
      fStop = GetStop(oDP, lEntryRec, fEntryValue)

      For lIdxL = lEntryRec + 1 To lExitRec

         ' A bar is considered only when its pivot is newer than the one behind the current level.
         If (anZZ(lIdxL) > anZZ(lLastPPIdx)) Then
            'if the pivot price has not already been plotted


            If (bLong) Then
               'plot line from Entry or last PP to this PP
               fRawLevel = RoundLevel(afDPLow(anZZ(lIdxL)) - fStop, oDP.TickSize)

               ' A level of exactly 0 counts as unset, so when entry had no pivot the first newer
               ' pivot becomes the level, and fFirstLevel keeps that value for the fallback line.
               If (fLastLevel = 0) Then fLastLevel = fRawLevel
               If (fFirstLevel = 0) Then fFirstLevel = fRawLevel

               ' Equal levels are accepted, so a new pivot at the same level draws a zero-height
               ' step and still moves lLastPPIdx forward.
               If (fRawLevel >= fLastLevel) Then
                  'if valid trailing Pivot Point and not a worse follow through PP
                  'in INT cases, the pivot is valid if equal to the last point

                  If (anZZ(lLastPPIdx) > -1) Then
                     'if not a backwards level then...

                     'From EntryRec/last PP to the next rec
                     modStops.PlotLine(CInt(IIf(lLastPPIdx < lEntryRec, lEntryRec, lLastPPIdx)), fLastLevel, lIdxL, fLastLevel, 0, afLine, afDate, anColor, anWidth, lPlotIndex)

                     'plot from previous Rec to the current rec
                     modStops.PlotLine(lIdxL, fLastLevel, lIdxL, fRawLevel, 1, afLine, afDate, anColor, anWidth, lPlotIndex)

                     bPlotted = True
                  End If

                  ' Without a valid entry pivot, the first qualifying pivot becomes the baseline
                  ' without drawing, so bPlotted stays False until a later pivot qualifies.
                  fLastLevel = fRawLevel
                  lLastPPIdx = lIdxL

               End If
            Else 'not bLong
               'plot line from Entry or last PP to this PP
               fRawLevel = RoundLevel(afDPHigh(anZZ(lIdxL)) + fStop, oDP.TickSize)

               If (fLastLevel = 0) Then fLastLevel = fRawLevel
               If (fFirstLevel = 0) Then fFirstLevel = fRawLevel

               ' Shorts mirror the long branch, using pivot highs plus the cushion and accepting
               ' only levels at or below the last one.
               If (fRawLevel <= fLastLevel) Then
                  'if valid trailing Pivot Point and not a worse follow through PP


                  If (anZZ(lLastPPIdx) > -1) Then
                     'if not a backwards level then...

                     'From EntryRec/last PP to the next rec
                     modStops.PlotLine(CInt(IIf(lLastPPIdx < lEntryRec, lEntryRec, lLastPPIdx)), fLastLevel, lIdxL, fLastLevel, 0, afLine, afDate, anColor, anWidth, lPlotIndex)

                     'plot from previous Rec to the current rec
                     modStops.PlotLine(lIdxL, fLastLevel, lIdxL, fRawLevel, 1, afLine, afDate, anColor, anWidth, lPlotIndex)

                     bPlotted = True
                  End If

                  fLastLevel = fRawLevel
                  lLastPPIdx = lIdxL

               End If
            End If

         End If

      Next

      ' The last level is extended to the exit bar; if nothing was drawn, the first or entry level
      ' is extended from entry instead, so any trade with a level still shows a line.
      If (bPlotted) Then
         modStops.PlotLine(CInt(IIf(lLastPPIdx < lEntryRec, lEntryRec, lLastPPIdx)), fLastLevel, lExitRec, fLastLevel, 0, afLine, afDate, anColor, anWidth, lPlotIndex)

      ElseIf (fFirstLevel <> 0) Then
         'there are no PPs to follow, extend out the first pivot level
         modStops.PlotLine(lEntryRec, fFirstLevel, lExitRec, fFirstLevel, 0, afLine, afDate, anColor, anWidth, lPlotIndex)

      ElseIf (fLastLevel) <> 0 Then
         'entry has PP, but none of the follow through PPs are a valid PP
         'there are no PPs to follow, extend out the first pivot level
         modStops.PlotLine(lEntryRec, fLastLevel, lExitRec, fLastLevel, 0, afLine, afDate, anColor, anWidth, lPlotIndex)


      End If


      ' The segment arrays are local to this call, so each trade's segments are drawn in their own
      ' call over the full record range.
      modStops.PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afLine, afDate, anColor, anWidth, lPlotIndex, manLineColor, manLineStyle, manLineWidth)
      Exit Sub


   End Sub

   Public Overloads Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

      Dim sDesc As String = String.Empty

      Try
         ' No parameter checks are made, so every setting is accepted.
         ValidParameters = True

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
      End Try

   End Function

End Class
