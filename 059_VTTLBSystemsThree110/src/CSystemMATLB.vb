' Runs a trendline-break trading system over a moving average of the closes. A trailing integer
' parameter picks the average: simple, exponential, triangular, weighted or zero-lag exponential.
' The simple average object sets the parameter and line layout in the constructor and supplies the
' period in both create methods. The other four objects are swapped in per call, after the user's
' values are copied into them. Each create method computes the chosen average, runs the trendline
' signals on it, filters them by slope against the two system levels and records them. CreatePlot
' does this over every bar and then draws the chosen average and its signals.
Option Strict Off
Option Explicit On

Imports VTIndi110
Imports ZenveLor
Imports VTTLBSystemsThree110.modTALNERIASystemUtils

Public Class CSystemMATLB
  Inherits ZenveLor.CSystemBase

  ''' <summary>
  ''' Values of the Moving Average Type parameter; the numbers matter because the parameter's range
  ''' runs from enuExponential (0) to enuZeroLagExponential (4) and both Select Case statements
  ''' match on them.
  ''' </summary>
  Enum enuMAType
    enuExponential = 0
    enuSimple = 1
    enuTriangular = 2
    enuWeighted = 3
    enuZeroLagExponential = 4
  End Enum


  '-----------------------------------------------------------------------
  'MAIN
  ' 5.10.2022 add NumLines and NumParams consts to replace hard-coded array bounds
  '-----------------------------------------------------------------------

  Private mnSystemParms, mnSystemLines As Integer

  ''' <summary>
  ''' Count of the system's own parameter slots passed to PrepTALNERIAParms; the type parameter is
  ''' added separately after them.
  ''' </summary>
  Private mnNumSystemParms As Integer = 3  ' vs UBound(mnSystemParms) set via init
  ''' <summary>
  ''' Count of the system's own lines, added after the average and trendline lines when the line
  ''' arrays are sized.
  ''' </summary>
  Private mnNumSystemLines As Integer = 4  ' vs UBound(mnSystemLines) set via init

  ''' <summary>
  ''' This and the five constants below go to PrepTALNERIAParms; here the range runs from -5 to 5 in
  ''' steps of 1. The constants declared without As still have type Single because of the ! suffix
  ''' on their literals.
  ''' </summary>
  Const mfCENTER_VALUE = 0.0!
  Const mfLOWEST_VALUE As Single = -5.0!
  Const mfHIGHEST_VALUE As Single = 5.0!
  Const mfINCREMENT_VALUE = 1.0!
  Const mfSHORT_ABOVE = 0.0!
  Const mfLONG_BELOW = 0.0!

  '2022.02.28 startUnion
    Dim moInd As New VTIndi110.CSimpleMovAvg
    ''' <summary>
    ''' Alternative averages for the type parameter; each one gets the user's values through
    ''' WriteParametersBack only in the branch that picks it.
    ''' </summary>
    Dim moIndExp As New VTIndi110.CExpMovAvg
    Dim moIndTriangular As New VTIndi110.CTriangularMovingAverage
    Dim moIndWeighted As New VTIndi110.CWeightedMovAvg
    Dim moIndZeroLag As New VTIndi110.CZeroLagExpMovAvg


  ''' <summary>
  ''' Trendline pattern shared by all five averages; its user parameter count shifts where the
  ''' system levels sit.
  ''' </summary>
  Dim moTrendlines As New CPatternTrendlines

  ''' <summary>
  ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
  ''' Below; the lines the indicator's, the trendlines' and the pivots'.
  ''' </summary>
  Public Sub New()
    Dim tSysParms As structParms, tSysLines As structLines
    Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

    ' Builds tSysParms and tSysLines, which LoadParms and LoadLines read below, so this call must
    ' come first.
    PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
    ' Offset of the first system parameter, always taken from the simple average; with 1 average
    ' parameter and 2 trendline parameters, the levels sit at indexes 3 and 4.
    mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
    mnSystemLines = moInd.NumLines + moTrendlines.NumLines

    InitializeDescription("Moving Average Trendline Break", "MATLB", "Trendline breaks of the moving average: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by its slope past Short Above and Long Below.")
    InitializeSystem(enuSystemClass.enuSystemClassPattern)
    ' LoadParms fills the arrays from the simple average, the trendlines and the system block; its
    ' return value becomes the parameter count.
    InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
    InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
    ' The average type comes last, after the system's own levels.
    InitializeParameters(mnNumParameters, "Moving Average Type", enuParamType.enuParamTypeInteger, enuMAType.enuSimple)
    ' Limits the type parameter, addressed as the last slot at mnNumParameters - 1, to 0 through
    ' 4. Both create methods read the type from that same index, so anything added after it would
    ' move those reads.
    InitializeParameterDisplaySettings(mnNumParameters - 1, enuMAType.enuExponential, enuMAType.enuZeroLagExponential)
    ' Sized to the simple average's lines, the trendline lines and the system's own lines;
    ' LoadLines fills one slot for each.
    Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
    LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
    InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
  End Sub
  '-------------------------------------------------------------

  Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
    ' The Catch filter below fills this with native stack details before the stack unwinds.
    Dim sNativeStack As String = ""
    Try
      ' Copies the user's values into the simple average first, because its period is used for
      ' every type.
      WriteParametersBack(Me, moInd, moTrendlines)

      Dim Results() As CPatternBase.TypePatternResult
      Dim fLong As Single, fShort As Single
      Dim nPeriod As Integer
      Dim pfActualPriceArray() As Single
      ' Each Case sets this to the instance for the chosen type; it is then used for the
      ' write-back and the trendline run.
      Dim oSelectedInd As ZenveLor.CIndicatorBase

      'Indicator Parameters
      nPeriod = moInd.ParameterValue(0)

      'System Parameters
      fLong = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 0)
      ' Both levels are read at offsets built from the simple average's parameter count, matching
      ' the constructor's layout.
      fShort = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 1)

      '----------------------------


      'Which MA
      Select Case CInt(Me.ParameterValue(Me.mnNumParameters - 1))
        ' CInt rounds the stored Single to the nearest integer, with halves going to the even
        ' number, so 2.5 picks enuTriangular and 3.5 picks enuZeroLagExponential.
        Case enuMAType.enuExponential
          oSelectedInd = moIndExp
          ' If the average cannot be computed, the method returns without recording any signals.
          If Not oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then Exit Sub
        Case enuMAType.enuSimple
          oSelectedInd = moInd
          If Not oIndicators.indSimpleMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then Exit Sub
        Case enuMAType.enuTriangular
          oSelectedInd = moIndTriangular
          If Not oIndicators.indTriangularMovingAverage(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then Exit Sub
        Case enuMAType.enuWeighted
          oSelectedInd = moIndWeighted
          If Not oIndicators.indWeightedMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then Exit Sub
        Case enuMAType.enuZeroLagExponential
          oSelectedInd = moIndZeroLag
          If Not oIndicators.indZeroLagExponentialMovingAverage(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then Exit Sub
        ' Any type value outside 0 to 4 ends the call with no signals.
        Case Else
          Exit Sub
      End Select

      ' Copies the user's values into the chosen average so the trendline run uses its settings;
      ' for the simple type this repeats the copy made at the start.
      WriteParametersBack(Me, oSelectedInd, moTrendlines)
      ' Passes Nothing and False where CreatePlot passes oPlot and True; this call only produces
      ' results.
      Results = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, oSelectedInd, pfActualPriceArray)

      ' Keeps or drops the raw results by the average's slope against the two levels before they
      ' are recorded.
      Results = FilterSignalsBySlope(nStartRec, nEndRec, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)

      'Record the signals
      RecordSignals(Results, oDP, oSignals, pfActualPriceArray)

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ' Logs the managed and native stacks; the method then returns normally instead of throwing.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


  ''' <summary>
  ''' Each type's branch repeats CreateSignals' compute, run, filter and record steps from bar 0 to
  ''' NumRec - 1, then draws that average and its signals.
  ''' </summary>
  Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
    Dim sNativeStack As String = ""
    Try
      Dim Results() As CPatternBase.TypePatternResult
      Dim bProhibitSignals As Boolean = True
      Dim bPivotAlerts As Boolean
      Dim fLong As Single, fShort As Single
      Dim nPeriods As Integer
      Dim pfActualPriceArray() As Single

      bPivotAlerts = False


      ' The simple average gets the values first because the period guard below reads its
      ' parameter.
      WriteParametersBack(Me, moInd, moTrendlines)
      WriteLinesBack(Me, moInd, moTrendlines)

      'Indicator Parameters
      nPeriods = moInd.ParameterValue(0)

      ' no patterns to pass

      'System Parameters
      fLong = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 0)
      ' Same slots as in CreateSignals, read before any branch so every type filters against the
      ' same levels.
      fShort = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 1)

      '----------------------------------------- 2-29-08 -------------------

      If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then
        ' Exits when the period is not positive or is longer than the series, for example a period
        ' of 30 on 20 bars.
        Exit Sub
      End If

      ' An empty series already exits above, since any period is then either at most 0 or above 0.
      If oDP.NumRec <= 0 Then Exit Sub

      'Which MA
      Select Case CInt(Me.ParameterValue(Me.mnNumParameters - 1))
        Case enuMAType.enuExponential
          ' Each branch writes both parameters and lines into its own average before running, so
          ' the drawn average uses the user's styles as well as the user's values.
          If oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriods, pfActualPriceArray) Then
            WriteParametersBack(Me, moIndExp, moTrendlines)
            WriteLinesBack(Me, moIndExp, moTrendlines)
            'First run the signals
            Results = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndExp, pfActualPriceArray)
            ' Filtering covers the full range, the same span passed to RunSignals above.
            Results = FilterSignalsBySlope(0, oDP.NumRec - 1, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)
            RecordSignals(Results, oDP, oSignals, pfActualPriceArray)
            'Plot the Indicator Values
            moIndExp.Plot(oDP, oIndicators, oPlot, Nothing)
            ' Draws the filtered results with the same average instance and series that produced
            ' them.
            PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndExp, pfActualPriceArray, Nothing, Nothing, True)
          End If
        ' This branch writes back to moInd again, repeating the copy made before the guard.
        Case enuMAType.enuSimple
          If oIndicators.indSimpleMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriods, pfActualPriceArray) Then
            WriteParametersBack(Me, moInd, moTrendlines)
            WriteLinesBack(Me, moInd, moTrendlines)
            'First run the signals
            Results = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, pfActualPriceArray)
            Results = FilterSignalsBySlope(0, oDP.NumRec - 1, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)
            RecordSignals(Results, oDP, oSignals, pfActualPriceArray)
            'Plot the Indicator Values
            moInd.Plot(oDP, oIndicators, oPlot, Nothing)
            PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, pfActualPriceArray, Nothing, Nothing, True)
          End If
        Case enuMAType.enuTriangular
          If oIndicators.indTriangularMovingAverage(0, oDP.NumRec, oDP.ArrClose, nPeriods, pfActualPriceArray) Then
            WriteParametersBack(Me, moIndTriangular, moTrendlines)
            WriteLinesBack(Me, moIndTriangular, moTrendlines)
            'First run the signals
            Results = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndTriangular, pfActualPriceArray)
            Results = FilterSignalsBySlope(0, oDP.NumRec - 1, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)
            RecordSignals(Results, oDP, oSignals, pfActualPriceArray)
            'Plot the Indicator Values
            moIndTriangular.Plot(oDP, oIndicators, oPlot, Nothing)
            PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndTriangular, pfActualPriceArray, Nothing, Nothing, True)
          End If
        Case enuMAType.enuWeighted
          If oIndicators.indWeightedMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriods, pfActualPriceArray) Then
            WriteParametersBack(Me, moIndWeighted, moTrendlines)
            WriteLinesBack(Me, moIndWeighted, moTrendlines)
            'First run the signals
            Results = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndWeighted, pfActualPriceArray)
            Results = FilterSignalsBySlope(0, oDP.NumRec - 1, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)
            RecordSignals(Results, oDP, oSignals, pfActualPriceArray)
            'Plot the Indicator Values
            moIndWeighted.Plot(oDP, oIndicators, oPlot, Nothing)
            PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndWeighted, pfActualPriceArray, Nothing, Nothing, True)
          End If
        ' Last recognized type; any value outside 0 to 4 matches no branch, so nothing is computed
        ' or drawn.
        Case enuMAType.enuZeroLagExponential
          If oIndicators.indZeroLagExponentialMovingAverage(0, oDP.NumRec, oDP.ArrClose, nPeriods, pfActualPriceArray) Then
            WriteParametersBack(Me, moIndZeroLag, moTrendlines)
            WriteLinesBack(Me, moIndZeroLag, moTrendlines)
            'First run the signals
            Results = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndZeroLag, pfActualPriceArray)
            Results = FilterSignalsBySlope(0, oDP.NumRec - 1, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)
            RecordSignals(Results, oDP, oSignals, pfActualPriceArray)
            'Plot the Indicator Values
            moIndZeroLag.Plot(oDP, oIndicators, oPlot, Nothing)
            PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moIndZeroLag, pfActualPriceArray, Nothing, Nothing, True)
          End If
      End Select

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ' Same logging as in CreateSignals; a failure while drawing is logged instead of being
      ' raised to the caller.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


End Class
