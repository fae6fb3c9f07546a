' Runs a trendline-break trading system over the bull power of the bars, computed from highs and
' closes using the indicator's period. The constructor lays out the parameters and lines in three
' blocks: the indicator's, then the trendline pattern's, then the system's own. Both create
' methods find the system values by that offset. CreateSignals and CreatePlot follow one pipeline:
' copy the user's values back into the indicator and trendline objects, compute the bull power
' series, run the trendline signals on it, filter them against the two system levels, then record
' them. CreatePlot also draws the indicator and the signals, and it always covers every bar.
Option Strict Off
Option Explicit On
Imports VTIndi110
Imports ZenveLor
Imports VTTLBSystemsThree110.modTALNERIASystemUtils

Public Class CSystemBULLTLB
  Inherits ZenveLor.CSystemBase
  '-----------------------------------------------------------------------
  'MAIN
  ' 5.10.2022 add NumLines and NumParams consts to replace hard-coded array bounds
  '-----------------------------------------------------------------------

  Private mnSystemParms, mnSystemLines As Integer

  ''' <summary>
  ''' Count of the system's own parameter slots, passed to PrepTALNERIAParms; the two levels are
  ''' read from the first two of these slots.
  ''' </summary>
  Private mnNumSystemParms As Integer = 3  ' vs UBound(mnSystemParms) set via init
  ''' <summary>
  ''' Count of the system's own lines, which come after the indicator and trendline lines; if those
  ''' two objects have 3 lines, the constructor's line arrays hold 3 + 4 = 7 entries, indexes 0 to
  ''' 6.
  ''' </summary>
  Private mnNumSystemLines As Integer = 4  ' vs UBound(mnSystemLines) set via init

  ''' <summary>
  ''' This and the next five constants go to PrepTALNERIAParms in the order center, lowest, highest,
  ''' increment, then the two level values; the range here runs from -2 to 2 in steps of 1 around 0.
  ''' </summary>
  Const mfLOWEST_VALUE As Single = -2.0!
  Const mfCENTER_VALUE As Single = 0.0!
  Const mfHIGHEST_VALUE As Single = 2.0!
  Const mfINCREMENT_VALUE As Single = 1.0!
  Const mfSHORT_ABOVE As Single = 0.0!
  Const mfLONG_BELOW As Single = 0.0!
  '-------------------------------------------------------------
  ' 2022.02.28 add declaration for External Indicator
  Dim moInd As New VTIndi110.CBullPower

  ''' <summary>
  ''' Trendline pattern shared by the constructor and both create methods; its user parameter count
  ''' and line count set where the system's own entries begin.
  ''' </summary>
  Dim moTrendlines As New CPatternTrendlines

  ''' <summary>
  ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
  ''' Below; the lines the indicator's, the trendlines' and the pivots'.
  ''' </summary>
  Public Sub New()
    ' PrepTALNERIAParms fills these before LoadParms and LoadLines read them, so that call has to
    ' come first.
    Dim tSysParms As structParms, tSysLines As structLines
    ' These start as Nothing; LoadParms fills them, and they then feed both parameter
    ' initialization calls.
    Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

    PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
    ' Offset of the first system parameter: with 1 indicator parameter and 2 trendline user
    ' parameters it is 3, so the create methods read the levels at indexes 3 and 4.
    mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
    ' Offset of the first system line, used to size the line arrays below.
    mnSystemLines = moInd.NumLines + moTrendlines.NumLines

    InitializeDescription("Bull Power Trendline Break", "BULLTLB", "Trendline breaks of the bull power: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
    InitializeSystem(enuSystemClass.enuSystemClassPattern)
    ' LoadParms gets the indicator, the trendlines and the prepared system parameters and fills
    ' the arrays; its return value is passed on as the parameter count.
    InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
    InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
    ' Sized to the indicator and trendline lines plus the system's own lines, so LoadLines has one
    ' slot for each line.
    Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
    LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
    InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
  End Sub
  ' 2022.02.28 end External Indicator
  '-------------------------------------------------------------

  Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
    ' FilterNativeException fills this inside the Catch filter. The filter runs before the stack
    ' unwinds, while Marshal.GetExceptionPointers still describes the fault. An exception the
    ' filter rejects passes on to the caller.
    Dim sNativeStack As String = ""
    Try
      Dim Results() As CPatternBase.TypePatternResult
      Dim bCreateAvgLine As Boolean = False
      Dim bProhibitSignals As Boolean = True
      Dim bPivotAlert As Boolean
      Dim fLong As Single, fShort As Single
      Dim nPeriod As Integer
      ' No plot object here: this run only produces results, and all drawing is done in
      ' CreatePlot.
      Dim oSystemPlot As ZenveLor.CSystemPlotBase = Nothing
      Dim pfActualPriceArray() As Single
      bPivotAlert = False
      'System Parameters
      '-----------------------------------------------------------------------
      'Indicators are the first items displayed in the parameters dialog
      'Patterns are second
      'User Defined Parameters are third
      'Finally, the system parameters are last
      '-----------------------------------------------------------------------

      'Write to and from the trendlines
      WriteParametersBack(Me, moInd, moTrendlines)

      'no patterns to pass

      'System Parameters
      nPeriod = moInd.ParameterValue(0)

      ' Both levels come from the system block that follows the indicator and trendline
      ' parameters; FilterSignals gets the first as the long value and the second as the short
      ' one.
      fLong = Me.ParameterValue(mnSystemParms + 0)
      fShort = Me.ParameterValue(mnSystemParms + 1)

      '-----------------------------------------------------------------------


      'Build the market array
      If oIndicators.indBullPower(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrClose, nPeriod, pfActualPriceArray) Then

        'Copy in the trendline data
        Results = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oSystemPlot, bPivotAlert, moTrendlines, moInd, pfActualPriceArray)

        'Filter the Signals
        Results = FilterSignals(nStartRec, nEndRec, fLong, fShort, mfLONG_BELOW, bProhibitSignals, oDP, pfActualPriceArray, Results)

        'Record the signals
        RecordSignals(Results, oDP, oSignals, pfActualPriceArray)

      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ' Logs the managed stack together with the native details the filter collected; the method
      ' then returns normally instead of throwing.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


  ''' <summary>
  ''' Recomputes the whole pipeline over the full series and also draws the indicator and the
  ''' signals, so the drawn signals come from the same run as those recorded here.
  ''' </summary>
  Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
    Dim sNativeStack As String = ""
    Try
      Dim nShortAbove As Single
      Dim nLongBelow As Single
      Dim pfActualPriceArray() As Single
      Dim pfShortPivotArray() As Single
      Dim LongPivotArray() As Single
      Dim Results() As CPatternBase.TypePatternResult
      Dim bProhibitSignals As Boolean = True
      Dim bCreateAveageLine As Boolean
      Dim bPivotAlert As Boolean
      Dim nPeriod As Integer
      ' nStartRec is never assigned, so it keeps its default of 0; with nEndRec set to NumRec - 1,
      ' the run spans every bar, for example 0 to 499 for 500 bars.
      Dim nStartRec As Integer, nEndRec As Integer
      bPivotAlert = False
      Dim nStep As Integer = 0
      nEndRec = oDP.NumRec - 1
      bCreateAveageLine = True


      ' Parameters and line settings are copied out to the indicator and trendlines before
      ' anything reads them, so the period and the drawing styles follow the user's current
      ' choices.
      WriteParametersBack(Me, moInd, moTrendlines)
      WriteLinesBack(Me, moInd, moTrendlines)

      ' no patterns to pass

      'Put the indicator values into nice struct
      '-----------------------------------------------------------------------
      nPeriod = moInd.ParameterValue(0)

      ' These are the same slots as fLong and fShort in CreateSignals, and they go to
      ' FilterSignals in the same order.
      nLongBelow = Me.ParameterValue(mnSystemParms + 0)
      nShortAbove = Me.ParameterValue(mnSystemParms + 1)


      ' test for bad params smartly and bail out
      If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then Exit Sub

      ' Guards against an empty series; when NumRec is 0 the period check above has already
      ' exited, because any period is then either at most 0 or above 0.
      If oDP.NumRec <= 0 Then Exit Sub

      Dim OpenBarsInvalid As Boolean = True
      Dim fBadHigh, fBadLow, fBadOpen, fBadClose As Single
      Dim fHighsValue, fLowsValue, fOpensValue, fClosesValue As Single
      If OpenBarsInvalid = False Then
        oDP.ArrHigh(nStep) = fBadHigh
        oDP.ArrLow(nStep) = fBadLow
        oDP.ArrOpen(nStep) = fBadOpen
        oDP.ArrClose(nStep) = fBadClose
      End If
      If OpenBarsInvalid <> True Then        'we have good data so execution stays here
        oDP.ArrHigh(nStep) = fHighsValue
        oDP.ArrLow(nStep) = fLowsValue
        oDP.ArrOpen(nStep) = fOpensValue
        oDP.ArrClose(nStep) = fClosesValue
      End If


      'Build the market array
      If oIndicators.indBullPower(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrClose, nPeriod, pfActualPriceArray) Then

        ' Array assignment copies only the reference, so both pivot arrays are the bull power
        ' series itself, and PlotSignals gets three names for one array.
        LongPivotArray = pfActualPriceArray
        pfShortPivotArray = pfActualPriceArray

        'Copy in the trendline data
        Results = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oPlot, bCreateAveageLine, moTrendlines, moInd, pfActualPriceArray)

        'Filter the Signals
        Results = FilterSignals(nStartRec, nEndRec, nLongBelow, nShortAbove, mfLONG_BELOW, bProhibitSignals, oDP, pfActualPriceArray, Results)

        'Record the signals
        RecordSignals(Results, oDP, oSignals, pfActualPriceArray)

        'Do the plots
        moInd.Plot(oDP, oIndicators, oPlot, Nothing)

        ' Draws the filtered results, passing the trendline pattern and the same bull power array
        ' that was used to find them.
        PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, pfActualPriceArray, pfShortPivotArray, LongPivotArray, False)

        'Plot Pivots only on a pivot alert
        If bPivotAlert Then
          PlotPivots(pfActualPriceArray, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, pfShortPivotArray, LongPivotArray, oIndicators)
        End If

      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ' Same logging as in CreateSignals; a failure while drawing is logged here instead of being
      ' raised to the caller.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


End Class
