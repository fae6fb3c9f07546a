Option Strict Off
Option Explicit On

Imports VTIndi110
Imports ZenveLor
Imports VTTLBSystemsThree110.modTALNERIASystemUtils

''' <summary>
''' Trendline-break system on the linear regression curve of closes. Its thresholds go to
''' FilterSignalsBySlope, not to FilterSignals as in the power systems.
''' </summary>
Public Class CSystemLNREGTLB
  Inherits ZenveLor.CSystemBase
  '-----------------------------------------------------------------------
  'MAIN
  ' 5.10.2022 add NumLines and NumParams consts to replace hard-coded array bounds
  '-----------------------------------------------------------------------

  Private mnSystemParms, mnSystemLines As Integer

  Private mnNumSystemParms As Integer = 3  ' vs UBound(mnSystemParms) set via init
  Private mnNumSystemLines As Integer = 4  ' vs UBound(mnSystemLines) set via init


  Const mfCENTER_VALUE = 0.0!
  Const mfLOWEST_VALUE As Single = -5.0!
  Const mfHIGHEST_VALUE As Single = 5.0!
  Const mfINCREMENT_VALUE = 1.0!
  Const mfSHORT_ABOVE = 0.0!
  Const mfLONG_BELOW = 0.0!
  '-------------------------------------------------------------
  ' 2022.02.28 add declaration for External Indicator
  Dim moInd As New VTIndi110.CLinearRegressionCurve

  Dim moTrendlines As New CPatternTrendlines

  ''' <summary>
  ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
  ''' Below; the lines the indicator's, the trendlines' and the pivots'.
  ''' </summary>
  Public Sub New()
    Dim tSysParms As structParms, tSysLines As structLines
    Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

    PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
    mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
    mnSystemLines = moInd.NumLines + moTrendlines.NumLines

    InitializeDescription("Linear Regression Trendline Break", "LNREGTLB", "Trendline breaks of the linear regression curve: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by its slope past Short Above and Long Below.")
    InitializeSystem(enuSystemClass.enuSystemClassPattern)
    InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
    InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
    Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
    LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
    InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
  End Sub
  '-------------------------------------------------------------

  Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
    ' Records signals for nStartRec to nEndRec. Nothing and False go to RunSignals because nothing
    ' is drawn. There is no period check here; when indLinearRegressionCurve returns False,
    ' nothing is recorded.
    Dim sNativeStack As String = ""
    Try
      Dim Results() As CPatternBase.TypePatternResult
      Dim bProhibitSignals As Boolean = True
      Dim bPivotAlert As Boolean
      Dim fLong As Single, fShort As Single
      Dim nPeriod As Integer
      Dim pfActualPriceArray() As Single
      bPivotAlert = False

      'System Parameters
      '-----------------------------------------------------------------------
      'Indicators are the first items displayed in the parameters dialog
      'Patterns are second
      'User Defined Parameters are third
      'Finally, the system parameters are last
      '-----------------------------------------------------------------------

      'Write to and from trendlines
      WriteParametersBack(Me, moInd, moTrendlines)

      'Indicator Parameters
      nPeriod = moInd.ParameterValue(0)

      'No Patterns

      'System Parameters
      fLong = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 0)
      ' Both thresholds sit after the indicator and trendline user parameters, matching the dialog
      ' order above. With 1 indicator parameter and 2 user parameters, fLong is parameter 3 and
      ' fShort is parameter 4.
      fShort = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 1)

      '-----------------------------------------------------------------------

      'Build the market array
      If oIndicators.indLinearRegressionCurve(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then

        'Copy in the trendline data
        Results = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, moInd, pfActualPriceArray)

        'Filter the Signals
        Results = FilterSignalsBySlope(nStartRec, nEndRec, fLong, fShort, fLong, oIndicators, oDP, pfActualPriceArray, Results)

        'Record the signals
        RecordSignals(Results, oDP, oSignals, pfActualPriceArray)

      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ' Reached only when the When filter returns True; otherwise the exception goes to the
      ' caller.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


  ''' <summary>
  ''' Runs RunSignals, the slope filter and recording over bars 0 to NumRec - 1 regardless of any
  ''' range, then draws the curve and the signals.
  ''' </summary>
  Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
    Dim sNativeStack As String = ""
    Try
      Dim fShort As Single
      Dim fLong As Single
      Dim pfActualPriceArray() As Single
      Dim Results() As CPatternBase.TypePatternResult
      Dim nPeriod As Integer

      'System Parameters
      '-----------------------------------------------------------------------
      'Indicators are the first items displayed in the parameters dialog
      'Patterns are second
      'User Defined Parameters are third
      'Finally, the system parameters are last
      '-----------------------------------------------------------------------


      'Write to and from the trendlines
      WriteParametersBack(Me, moInd, moTrendlines)

      'Write to and from the lines
      WriteLinesBack(Me, moInd, moTrendlines)


      'Indicator Parameters
      nPeriod = moInd.ParameterValue(0)

      'System Parameters
      fLong = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 0)
      fShort = Me.ParameterValue(moInd.NumParameters + moTrendlines.NumUserParms + 1)

      '-----------------------------------------------------------------------

      ' test for bad params smartly and bail out
      If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then
        ' Reached when the period is outside 1 to NumRec; with 30 bars, 30 passes and 31 exits.
        ' With NumRec 0 or less no period passes, so empty data already exits here.
        Exit Sub
      End If

      If oDP.NumRec <= 0 Then
        Exit Sub
      End If

      'Build the market array
      If oIndicators.indLinearRegressionCurve(0, oDP.NumRec, oDP.ArrClose, nPeriod, pfActualPriceArray) Then


        'Run the system and record the Signals
        Results = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True,
                             moTrendlines, moInd, pfActualPriceArray)

        'Filter the Signals
        Results = FilterSignalsBySlope(0, oDP.NumRec - 1, fLong, fShort, fLong,
                                       oIndicators, oDP, pfActualPriceArray, Results)

        'Record the signals
        RecordSignals(Results, oDP, oSignals, pfActualPriceArray)

        'Do the plots
        moInd.Plot(oDP, oIndicators, oPlot, Nothing)

        ' There are no pivot arrays here. Nothing fills those slots and the last argument is True,
        ' unlike the bear and bull power systems.
        PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, pfActualPriceArray, Nothing, Nothing, True)

      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub


End Class
