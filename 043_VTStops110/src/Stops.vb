' Four exit stops for a trading strategy, each derived from CStopBase. Each constructor registers
' the stop's name, parameters, display lines and stop settings. The host then calls Summary for
' the strategy text, CalculateExit per trade and Plot for the chart. CalculateExit gets the
' trade's entry record and a ByRef tExitInfo already holding an exit bar, and moves nExitBar only
' to an earlier or equal bar, tagging nSigExit with the stop that fired. Both pivot stops read the
' same pivot-point calculation from the data provider for term mnTerm. Every member logs failures
' through LogError when the FilterNativeException filter accepts them.
Imports System
Imports System.Diagnostics
Imports ZenveLor

'STOPS 
Public Class CStops_NBar
  Inherits CStopBase
  Public Sub New()
    InitializeDescription(CStopsLib.gnLibraryID, "N-Bar", "N-Bar", "Exits the trade a set number of bars after entry.")
    InitializeParameters(1, New String() {"Number of Bars"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {5})
    InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
  End Sub


  Public Overrides ReadOnly Property Summary() As String 'DESCRIPTION OF STOP; SHOWN IN EXPORTED STRATEGY TEXT
    Get
      Const PROCEDURE_NAME As String = "Summary"

      ' The empty string makes the Select below always take Case Else. It is also the context text
      ' handed to the exception filter and the log.
      Dim SUMMARY_CONST As String = String.Empty

      Try

        Select Case SUMMARY_CONST
          Case Else
            ' The parameter value is passed with text holding a %1 placeholder.
            Return TL("N-Bar stop with an exit firing after %1 period(s).", mafParamValue(0))
        End Select

      Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, SUMMARY_CONST)
        ' When an exception is logged here, the getter ends without a Return, so Summary yields
        ' Nothing.
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & SUMMARY_CONST, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' tExitInfo arrives holding the exit bar set by earlier processing. This stop only replaces it
  ''' with entry + N when that bar is not later.
  ''' </summary>
  Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo) 'CALCULATES EXIT COMMANDS
    Const PROCEDURE_NAME As String = "CalculateExit"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try
      ' A negative bar count leaves tExitInfo untouched, and the stop is not marked active.
      If mafParamValue(0) < 0 Then Exit Sub
      ' If N bars after entry falls past the current exit bar, the other exit comes first and
      ' nothing changes. For example, entry 100, nExitBar 103 and N 5 exits here because 5 > 3.
      If mafParamValue(0) > tExitInfo.nExitBar - lEntryRec Then Exit Sub
      tExitInfo.bActive = True
      ' The first i meeting the test is entry + N. With entry 100, N 5 and nExitBar 120, the loop
      ' stops at i 105 and sets nExitBar to 105. N = 0 fires at once on the entry bar.
      For i As Integer = lEntryRec To tExitInfo.nExitBar
        If i >= lEntryRec + mafParamValue(0) Then
          tExitInfo.nExitBar = lEntryRec + CInt(mafParamValue(0))
          tExitInfo.nSigExit = enuStops.enuStopNBar
          Exit Sub
        End If
      Next i
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  ''' <summary>
  ''' The Try is empty, so nothing is drawn for this stop.
  ''' </summary>
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short) 'PLOTS PARAMETRIC STOP FOR CHARTER
    Const PROCEDURE_NAME As String = "Plot"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  ''' <summary>
  ''' Every parameter must be a non-negative whole number no larger than Integer.MaxValue. One bad
  ''' value makes the result False.
  ''' </summary>
  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean 'ENSURE THAT PARAMETERS ARE OK, RETURN TRUE OR SET STOP'S VALIDITY SWITCH
    Const PROCEDURE_NAME As String = "ValidParameters"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try
      Dim bGoodParams As Boolean = True

      For j As Integer = 0 To mafParamValue.Length - 1
        ' The difference from CInt detects fractions. For 5.5, CInt gives 6 by banker's rounding,
        ' the difference is 0.5 and the value is rejected. For 5.0 the difference is 0.
        If mafParamValue(j) < 0 Or mafParamValue(j) > Integer.MaxValue Or Math.Abs(mafParamValue(j) - CInt(mafParamValue(j))) > 0 Then
          bGoodParams = False
        End If
      Next j

      ' sErrorDescription is written only on failure, so on success the caller's string stays as
      ' it was.
      If Not bGoodParams Then sErrorDescription = TL("Invalid Parameter")

      Return bGoodParams
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Function

End Class

''' <summary>
''' Exits at the first high or low pivot that appears after entry, using the pivot-point calculation
''' for the selected term. It has no numeric parameters and one display line for the zig-zag.
''' </summary>
Public Class CStops_NextPivotPoint
  Inherits CStopBase
  Public Sub New()
    InitializeDescription(CStopsLib.gnLibraryID, "Next Pivot Point", "Next Pivot", "Exits at the first pivot of the chosen term that forms after entry.")
    InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    InitializeDisplaySettings(1, New String() {"Zig Zag"})
    ' Unlike the N-Bar stop, this setup also passes a term, enuTermMedium.
    InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, enuTerm.enuTermMedium, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
  End Sub


  Public Overrides ReadOnly Property Summary() As String 'DESCRIPTION OF STOP; SHOWN IN EXPORTED STRATEGY TEXT
    Get
      Const PROCEDURE_NAME As String = "Summary"

      Dim SUMMARY_CONST As String = String.Empty

      Try

        Dim sTerm As String
        ' A term outside the three known values is labelled "? Term".
        Select Case mnTerm
          Case enuTerm.enuTermShort : sTerm = "short Term"
          Case enuTerm.enuTermMedium : sTerm = "medium Term"
          Case enuTerm.enuTermLong : sTerm = "long Term"
          Case Else : sTerm = "? Term"
        End Select

        Dim s As String
        ' Every unit branch builds the same text, so the summary varies only with the term.
        Select Case mnUnit
          Case enuPriceUnit.enuPriceUnitPoints : s = "Next Pivot Point exit (" & sTerm & ")."
          Case enuPriceUnit.enuPriceUnitPercent : s = "Next Pivot Point exit (" & sTerm & ")."
          Case enuPriceUnit.enuPriceUnitATR : s = "Next Pivot Point exit (" & sTerm & ")."
          Case Else : s = "Next Pivot Point exit (" & sTerm & ")."
        End Select

        Return s
      Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, SUMMARY_CONST)
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & SUMMARY_CONST, False)
      End Try
    End Get
  End Property

  Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo) 'CALCULATES EXIT COMMANDS
    Const PROCEDURE_NAME As String = "CalculateExit"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try
      Dim afParam(0) As Single
      Dim anHighIdx() As Integer
      Dim anLowIdx() As Integer
      Dim lHighBarNumber As Integer
      Dim lLowBarNumber As Integer

      ' The single calculation parameter is 1, the same value CStops_ProfitPivotPoint.GetStop
      ' passes for its pivot-point request.
      afParam(0) = 1
      ' The assignment converts oDP to COTDPBase at run time. A provider of another type raises an
      ' exception, which lands in the handler below.
      Dim oZZ As COTDPBase = oDP
      Dim oCalc As CCalculationsBase = oZZ.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afParam)

      ' Slot 0 holds high pivots and slot 1 holds low pivots. Each is indexed by bar and holds a
      ' bar number, which the code below compares with the entry and exit bars.
      anHighIdx = oCalc.ArrayIntegerData(0)
      anLowIdx = oCalc.ArrayIntegerData(1)

      ' Without either array the stop stays inactive and the exit is unchanged.
      If anHighIdx Is Nothing Or anLowIdx Is Nothing Then Exit Sub
      tExitInfo.bActive = True

      ' The scan runs from the entry bar forward, reading which high and low pivot each bar
      ' currently refers to.
      For i As Integer = lEntryRec To oDP.NumRec - 1
        lHighBarNumber = anHighIdx(i)
        lLowBarNumber = anLowIdx(i)

        ' Once both referenced pivots sit at or beyond the current exit bar, no earlier exit is
        ' possible, so the scan ends.
        If lHighBarNumber >= tExitInfo.nExitBar And lLowBarNumber >= tExitInfo.nExitBar Then Exit Sub

        ' The first bar that refers to a pivot after entry decides the exit. The earlier of the
        ' qualifying pivot bars wins. For example, with entry 50 and nExitBar 80, a high pivot at
        ' 55 and a low at 53 set nExitBar to 55, then to 53.
        If lHighBarNumber > lEntryRec Or lLowBarNumber > lEntryRec Then
          If lHighBarNumber > lEntryRec And lHighBarNumber < tExitInfo.nExitBar Then
            tExitInfo.nExitBar = lHighBarNumber
            tExitInfo.nSigExit = enuStops.enuStopNextPivot
          End If

          If lLowBarNumber > lEntryRec And lLowBarNumber < tExitInfo.nExitBar Then
            tExitInfo.nExitBar = lLowBarNumber
            tExitInfo.nSigExit = enuStops.enuStopNextPivot
          End If

          ' The scan stops after the first new pivot even if neither pivot beat the existing exit
          ' bar.
          Exit Sub

        End If
      Next i
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  ''' <summary>
  ''' Draws the zig-zag for mnTerm across all records using display setting 0's color, style and
  ''' width.
  ''' </summary>
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short) 'PLOTS PARAMETRIC STOP FOR CHARTER
    Const PROCEDURE_NAME As String = "Plot"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try
      ' An empty data set draws nothing and also avoids a range ending at -1.
      If oDP.NumRec <= 0 Then Exit Sub
      PlotPriceZigZag(oDP, oIndicators, oPlot, mnTerm, 1, 0, oDP.NumRec - 1, manLineColor(0), manLineStyle(0), manLineWidth(0))

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub
End Class

''' <summary>
''' A profit target taken from the last pivot before entry. A long trade targets pivot high +
''' average swing − cushion; a short trade targets pivot low − average swing + cushion. Parameters:
''' cushion (default 0), ATR period (default 14) and a bar cap (0 means no cap). The default unit is
''' percent.
''' </summary>
Public Class CStops_ProfitPivotPoint
  Inherits CStopBase
  Public Sub New()
    InitializeDescription(CStopsLib.gnLibraryID, "Profit Pivot Point", "Profit Pivot", "Takes profit at the last pivot before entry plus the average swing, less a cushion.")
    InitializeParameters(3, New String() {"Cushion", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {0, 14, 0})
    InitializeDisplaySettings(2, New String() {"Target", "Swing"})
    InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, enuTerm.enuTermMedium, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
  End Sub


  Public Overrides ReadOnly Property Summary() As String 'DESCRIPTION OF STOP; SHOWN IN EXPORTED STRATEGY TEXT
    Get
      Const PROCEDURE_NAME As String = "Summary"

      Dim SUMMARY_CONST As String = String.Empty

      Try
        Dim sTerm As String
        Select Case mnTerm
          Case enuTerm.enuTermShort : sTerm = "short Term"
          Case enuTerm.enuTermMedium : sTerm = "medium Term"
          Case enuTerm.enuTermLong : sTerm = "long Term"
          Case Else : sTerm = "? term"
        End Select

        Dim s As String
        Select Case mnUnit
          Case enuPriceUnit.enuPriceUnitPoints
            s = "Profit Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " points."
          Case enuPriceUnit.enuPriceUnitPercent
            s = "Profit Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " percent."
          Case enuPriceUnit.enuPriceUnitATR
            s = "Profit Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " ATR."
          Case enuPriceUnit.enuPriceUnitPip
            s = "Profit Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & " PIPs."
          Case Else
            s = "Profit Pivot Point (" & sTerm & ") with a cushion of " & mafParamValue(0).ToString & "."
        End Select

        Return s
      Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, SUMMARY_CONST)
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & SUMMARY_CONST, False)
      End Try
    End Get
  End Property

  Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo) 'CALCULATES EXIT COMMANDS
    Const PROCEDURE_NAME As String = "CalculateExit"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try
      ' GetStop reads the bar before entry, so entry record 0 is skipped.
      If lEntryRec <= 0 Then Exit Sub
      ' ATR units need a positive ATR period for GetStop's ATR lookup.
      If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      'CONVERT ENTRY RELATIVE TO SELECTION - fEntryValue
      Select Case mnEntryCalcOption
        Case INSStops.enuEntryCalcOptions.enuEntry      'AT_SIGNAL_TO_STOP_FILLED
        Case INSStops.enuEntryCalcOptions.enuOpen         'FILL_AT_OPEN_NEXT_BAR
          ' For enuEntry the value passed in is kept. The other options replace it with the entry
          ' bar's open, or with the close, high or low of the bar before entry.
          fEntryValue = oDP.Open(lEntryRec)
        Case INSStops.enuEntryCalcOptions.enuClose        'FILL_AT_CLOSE_NEXT_BAR
          fEntryValue = oDP.Close(lEntryRec - 1)
        Case INSStops.enuEntryCalcOptions.enuHighLow   'FILL_AT_CLOSE_OF_SIGNAL_BAR
          If bLong Then
            fEntryValue = oDP.High(lEntryRec - 1)
          Else
            fEntryValue = oDP.Low(lEntryRec - 1)
          End If
      End Select

      Dim lPP As Integer
      Dim fPPAvgMove As Single
      Dim fPP As Single
      Dim bOK As Boolean
      Dim lBarsElapsed As Integer
      Dim lCushionBarNum As Integer

      ' The stop is marked active before the pivot check. When no pivot exists, GetStop returns 0,
      ' both profit levels become 0 and the exit bar is left alone.
      tExitInfo.bActive = True

      tExitInfo.fCurrentProfitLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue, lPP, fPP, fPPAvgMove, bOK)
      tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel

      If Not bOK Then Exit Sub

      ' A positive bar cap limits how far the target is searched. For example, entry 200 with cap
      ' 10 scans to 210 when nExitBar is 230, and to nExitBar when that is 205 or less.
      If mafParamValue(2) > 0 Then  'IF USING LAID-BACK EXIT AFTER "Z" BARS USE THIS CODE
        If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then
          lCushionBarNum = lEntryRec + CInt(mafParamValue(2))
        Else
          lCushionBarNum = tExitInfo.nExitBar
        End If
      Else
        lCushionBarNum = tExitInfo.nExitBar
      End If

      Dim fHigh() As Single
      Dim fLow() As Single
      ' In close-through mode, closes stand in for both highs and lows, so only a close at or
      ' beyond the target counts.
      If bCloseThruStop Then                                        'CLOSE THROUGH DEFINED STOP
        fHigh = oDP.ArrClose()
        fLow = oDP.ArrClose()
      Else
        fHigh = oDP.ArrHigh()
        fLow = oDP.ArrLow()
      End If
      ' A long trade exits on the first bar, starting at the entry bar, whose high reaches the
      ' target. A short trade exits on the first bar whose low falls to it. With no hit, nExitBar
      ' is unchanged.
      If bLong Then
        For lBarsElapsed = lEntryRec To lCushionBarNum
          If fHigh(lBarsElapsed) >= tExitInfo.fCurrentProfitLevel Then
            tExitInfo.nExitBar = lBarsElapsed
            tExitInfo.nSigExit = enuStops.enuStopProfitPivot
            Exit For
          End If
        Next
      Else
        For lBarsElapsed = lEntryRec To lCushionBarNum
          If fLow(lBarsElapsed) <= tExitInfo.fCurrentProfitLevel Then
            tExitInfo.nExitBar = lBarsElapsed
            tExitInfo.nSigExit = enuStops.enuStopProfitPivot
            Exit For
          End If
        Next
      End If

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  ''' <summary>
  ''' Back-solves the cushion so that the target equals fStopLevel. A long target is fPPAvgMove −
  ''' cushion, so the cushion is fPPAvgMove − fStopLevel. For example, pivot high 105 plus average
  ''' move 10 gives 115; a wanted level of 112 gives a cushion of 3. Tick rounding in GetStop is not
  ''' reversed.
  ''' </summary>
  Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean) 'CALCULATES BEST STOP VALUES FOR A TRADE
    Const PROCEDURE_NAME As String = "CalculateParam"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try

      If lEntryRec <= 0 Then Exit Sub
      If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      Dim lPP As Integer
      Dim fPPAvgMove As Single
      Dim fPP As Single
      Dim bOK As Boolean
      Dim fDiff As Single

      Select Case mnEntryCalcOption
        Case INSStops.enuEntryCalcOptions.enuEntry      'AT_SIGNAL_TO_STOP_FILLED
        Case INSStops.enuEntryCalcOptions.enuOpen          'FILL_AT_OPEN_NEXT_BAR
          fEntryValue = oDP.Open(lEntryRec)
        Case INSStops.enuEntryCalcOptions.enuClose      'FILL_AT_CLOSE_NEXT_BAR
          fEntryValue = oDP.Close(lEntryRec - 1)
        Case INSStops.enuEntryCalcOptions.enuHighLow      'FILL_AT_CLOSE_OF_SIGNAL_BAR
          If bLong Then
            fEntryValue = oDP.High(lEntryRec - 1)
          Else
            fEntryValue = oDP.Low(lEntryRec - 1)
          End If
      End Select

      ' Points units make the derived cushion a plain price distance. mnUnit keeps this value
      ' after the call, so later Summary and CalculateExit calls treat parameter 0 as points.
      mnUnit = enuPriceUnit.enuPriceUnitPoints

      Dim fTemp As Single = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue, lPP, fPP, fPPAvgMove, bOK)     'CHECK TO SEE IF PP HAS BEEN IDENTIFIED YET

      ' With no pivot before entry, parameter 0 keeps its old value.
      If lPP < 0 Then
        Exit Sub
      Else
        If bLong Then
          ' For a short trade the sign flips. For example, pivot low 95 minus move 10 gives 85; a
          ' wanted level of 88 gives a cushion of 3.
          fDiff = fPPAvgMove - fStopLevel
        Else 'SHORT
          fDiff = fStopLevel - fPPAvgMove
        End If

        mafParamValue(0) = fDiff
      End If

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the tick-rounded target. The ByRef outputs are the pivot bar, the pivot price and the
  ''' pivot shifted by the average swing. When no pivot is known before entry, bOK stays False and
  ''' the return value is 0.
  ''' </summary>
  Private Function GetStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByRef nPP As Integer, ByRef fPP As Single, ByRef fPPAvgMove As Single, ByRef bOK As Boolean) As Single
    Const PROCEDURE_NAME As String = "GetStop"

    Dim oZZ As COTDPBase

    Dim fAvgMove As Single
    Dim fPPCushion As Single
    Dim fATRTick As Single
    Dim afParam(0) As Single

    afParam(0) = 1 'fCurrentValue type

    bOK = False

    oZZ = oDP
    Dim oCalc As CCalculationsBase = oZZ.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afParam)

    ' Series 0 (high pivots) serves long trades and series 1 (low pivots) serves short trades.
    ' Reading at lEntryRec − 1 limits the choice to pivots known before the entry bar.
    nPP = oCalc.IntegerData(CShort(IIf(bLong, 0, 1)), lEntryRec - 1)

    If nPP < 0 Then Exit Function

    bOK = True

    'IF CUSHIONING FROM PP GET CUSHION AMOUNT
    If mnUnit = enuPriceUnit.enuPriceUnitATR Then
      ' The ATR of the bar before entry is used over the parameter 1 period. A non-positive or
      ' out-of-range value falls back to 1% of entry, so entry 50 gives a cushion of 0.5.
      fATRTick = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
      If fATRTick > -1.0E+38 And fATRTick < 1.0E+38 And fATRTick > 0 Then
        fPPCushion = mafParamValue(0) * fATRTick
      Else
        fPPCushion = fEntryValue * 0.01F
      End If
    Else
      If mnUnit = enuPriceUnit.enuPriceUnitPercent Then
        ' For example, entry 200 with a cushion of 1.5 percent gives 3 price units.
        fPPCushion = fEntryValue * mafParamValue(0) / 100
      Else
        ' Pips are converted with the symbol's pip size only for forex symbols. Otherwise the
        ' value is used as raw price units.
        If mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForexBase Then
          fPPCushion = mafParamValue(0) * CSng(oDP.ProfitData.Pip)
        Else
          fPPCushion = mafParamValue(0)
        End If
      End If
    End If

    fAvgMove = GetAvgMove(oDP, oCalc, lEntryRec)

    'GET CURRENT PP & CUSHION AWAY (DEPENDING ON LONG OR SHORT TRADE WITH FEWER TICKS)
    If bLong Then
      ' Worked long case: a pivot high of 105, average move 10 and cushion 3 give 112 before
      ' RoundLevel snaps it to oDP.TickSize.
      fPP = oDP.High(nPP)
      fPPAvgMove = fPP + fAvgMove
      Return RoundLevel(fPPAvgMove - fPPCushion, oDP.TickSize)
    Else
      fPP = oDP.Low(nPP)
      fPPAvgMove = fPP - fAvgMove
      Return RoundLevel(fPPAvgMove + fPPCushion, oDP.TickSize)
    End If
  End Function

  ''' <summary>
  ''' Walks back from the entry bar. Each time the referenced high or low pivot changes, it adds
  ''' |high of held high pivot − low of held low pivot|, for up to 4 pairs, and returns their mean.
  ''' Bar 0 is not visited. For example, swings of 8, 12, 10 and 10 give 10.
  ''' </summary>
  Private Function GetAvgMove(ByVal oDP As CNSDPBase, ByVal oZZ As CCalculationsBase, ByVal lEntryRec As Integer) As Single 'GET VOLATILITY FOR TRADE
    Const PROCEDURE_NAME As String = "GetAvgMove"

    Dim anHighIdx() As Integer = oZZ.ArrayIntegerData(0)
    Dim anLowIdx() As Integer = oZZ.ArrayIntegerData(1)

    Dim fSum As Single, fAvgMove As Single
    Dim i As Integer, nCount As Integer

    Dim lAvgHighIndex As Integer = anHighIdx(lEntryRec)
    Dim lAvgLowIndex As Integer = anLowIdx(lEntryRec)

    For i = lEntryRec To 1 Step -1
      ' The two negated comparisons joined by Or are true when either referenced pivot differs
      ' from the held pair.
      If Not (lAvgHighIndex = anHighIdx(i)) Or Not (lAvgLowIndex = anLowIdx(i)) Then  '!'not' is used as an OR with "=", ie. if they are not equal
        ' A negative index means no pivot exists yet, so that pair is not counted, but the held
        ' pair still advances.
        If lAvgHighIndex >= 0 And lAvgLowIndex >= 0 Then
          nCount += 1
          fSum += Math.Abs(oDP.High(lAvgHighIndex) - oDP.Low(lAvgLowIndex))
        End If
        lAvgHighIndex = anHighIdx(i)
        lAvgLowIndex = anLowIdx(i)
      End If
      ' At most 4 swings feed the average, so only the most recent movement counts.
      If nCount >= 4 Then Exit For
    Next

    ' With no swings counted, the average is 0, so the target is the pivot adjusted only by the
    ' cushion.
    If nCount > 0 Then fAvgMove = fSum / nCount
    Return fAvgMove
  End Function

  ''' <summary>
  ''' Walks the strategy's trades, builds three line segments per trade from GetStop, then draws all
  ''' of them in one PlotPriceMultiLine call.
  ''' </summary>
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short) 'PLOTS PARAMETRIC STOP FOR CHARTER
    Const PROCEDURE_NAME As String = "Plot"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try
      If oDP.NumRec <= 0 Then Exit Sub
      If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

      ' These arrays start unallocated. PlotLine receives them with each segment, and
      ' PlotPriceMultiLine draws them after the loop.
      Dim fMultiLineY()() As Single
      Dim fMultiLineX()() As Single
      Dim nElementCount() As Integer
      Dim nColorStyle() As Short

      Dim nEntryBar As Integer
      Dim nExitBar As Integer
      Dim fEntry As Single
      Dim bLong As Boolean
      Dim nTradeIndex As Integer
      Dim qty As Integer
      Dim bGotTrade As Boolean

      Dim nPP As Integer
      Dim fPP2 As Single
      Dim fPP3 As Single
      Dim bOK As Boolean
      Dim nColorSelect As Integer

      ' Trade lookup starts from index 0. Each call returns the index to continue from in
      ' nTradeIndex.
      bGotTrade = oSignals.GetNextTrade(0, nEntryBar, nExitBar, nTradeIndex, qty, fEntry, bLong)
      ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
      ' rather than ending the walk, since the stop reads the bar before entry.
      If bGotTrade And nEntryBar = 0 Then bGotTrade = oSignals.GetNextTrade(nTradeIndex, nEntryBar, nExitBar, nTradeIndex, qty, fEntry, bLong)

      ' The walk ends when trades run out or a trade enters at record 0.
      Do While bGotTrade And nEntryBar > 0
        ' A trade lasting more than parameter 2 bars is drawn only up to that many bars after
        ' entry, as CalculateExit scans it.
        If mafParamValue(2) > 0 Then
          ' For example, entry 300 with cap 20 and exit 350 draws the target only to bar 320.
          If nExitBar > nEntryBar + mafParamValue(2) Then nExitBar = nEntryBar + CInt(mafParamValue(2)) 'LAID-BACK STOP
        End If

        'CONVERT ENTRY RELATIVE TO SELECTION - fEntry
        Select Case mnEntryCalcOption
          Case INSStops.enuEntryCalcOptions.enuEntry      'AT_SIGNAL_TO_STOP_FILLED
          Case INSStops.enuEntryCalcOptions.enuOpen      'FILL_AT_OPEN_NEXT_BAR
            fEntry = oDP.Open(nEntryBar)
          Case INSStops.enuEntryCalcOptions.enuClose      'FILL_AT_CLOSE_NEXT_BAR
            fEntry = oDP.Close(nEntryBar - 1)
          Case INSStops.enuEntryCalcOptions.enuHighLow      'FILL_AT_CLOSE_OF_SIGNAL_BAR
            If bLong Then
              fEntry = oDP.High(nEntryBar - 1)
            Else
              fEntry = oDP.Low(nEntryBar - 1)
            End If
        End Select

        'COMPUTE CUSHIONED PP STOP LEVEL USING ENTRY BAR AND ENTRY VALUE BECAUSE STOP IS "ANCHORED" TO ENTRY.
        Dim fStopLevel As Single = GetStop(oDP, oIndicators, bLong, nEntryBar, fEntry, nPP, fPP2, fPP3, bOK)
        ' Segments are drawn only when a pivot existed. The first runs at the pivot bar from the
        ' pivot price to the pivot shifted by the average swing, and the second runs from there to
        ' the target at the entry bar; both are tagged 1. The third is the horizontal target from
        ' entry to exit, tagged 0.
        If bOK Then
          PlotLine(nPP, fPP2, nPP, fPP3, 1, fMultiLineY, fMultiLineX, nElementCount, nColorStyle, nColorSelect) 'Top of consolidation
          PlotLine(nPP, fPP3, nEntryBar, fStopLevel, 1, fMultiLineY, fMultiLineX, nElementCount, nColorStyle, nColorSelect) 'Bottom of consolidation
          PlotLine(nEntryBar, fStopLevel, nExitBar, fStopLevel, 0, fMultiLineY, fMultiLineX, nElementCount, nColorStyle, nColorSelect) 'Stop Line
        End If

        ' The next trade is looked up after the one just drawn.
        bGotTrade = oSignals.GetNextTrade(nTradeIndex, nEntryBar, nExitBar, nTradeIndex, qty, fEntry, bLong)
      Loop

      ' All collected segments are drawn over the full record range, including an empty set when
      ' no trade qualified.
      PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, fMultiLineY, fMultiLineX, nElementCount, nColorStyle, nColorSelect, manLineColor, manLineStyle, manLineWidth)

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  ''' <summary>
  ''' The default indexed property, queried per parameter. PARAM_ADJ_CONST is empty, so Case Else
  ''' always runs. An exception that gets logged makes the getter return False.
  ''' </summary>
  Default Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
    Get
      Const PROCEDURE_NAME As String = "ParamAdjustable"

      Dim PARAM_ADJ_CONST As String = String.Empty

      Try

        Select Case PARAM_ADJ_CONST
          Case Else
            ' Only parameter 0, the cushion that CalculateParam works out, is reported as adjustable.
            Return nParamIndex = 0
        End Select

      Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, PARAM_ADJ_CONST)
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & PARAM_ADJ_CONST, False)
      End Try
    End Get
  End Property
End Class

''' <summary>
''' Declares no parameters and returns a fixed summary. Its CalculateExit and Plot bodies are empty,
''' so tExitInfo comes back exactly as received and nothing is drawn.
''' </summary>
Public Class CStops_ReversingSignals
  Inherits CStopBase
  Public Sub New()
    InitializeDescription(CStopsLib.gnLibraryID, "Reversing Signals", "Reversing", "Exits when the system signals the opposite direction.")
    InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
  End Sub


  Public Overrides ReadOnly Property Summary() As String 'DESCRIPTION OF STOP; SHOWN IN EXPORTED STRATEGY TEXT
    Get
      Const PROCEDURE_NAME As String = "Summary"

      Dim SUMMARY_CONST As String = String.Empty

      Try

        Return "Reversing Signals Exit."
      Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, SUMMARY_CONST)
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & SUMMARY_CONST, False)
      End Try
    End Get
  End Property

  Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo) 'CALCULATES EXIT COMMANDS
    Const PROCEDURE_NAME As String = "CalculateExit"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short) 'PLOTS PARAMETRIC STOP FOR CHARTER
    Const PROCEDURE_NAME As String = "Plot"
    Dim CONTINGENCY_INFO As String = String.Empty

    Try

    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, CONTINGENCY_INFO)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & CONTINGENCY_INFO, False)
    End Try
  End Sub
End Class
