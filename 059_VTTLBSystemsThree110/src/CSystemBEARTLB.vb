Option Strict Off
Option Explicit On

Imports VTIndi110
Imports ZenveLor
Imports VTTLBSystemsThree110.modTALNERIASystemUtils

''' <summary>
''' Trendline-break system on bear power built from lows and closes. CreateSignals only records
''' signals. CreatePlot rebuilds the indicator over every bar, records the signals the same way and
''' then draws.
''' </summary>
Public Class CSystemBEARTLB
  Inherits ZenveLor.CSystemBase
  '-----------------------------------------------------------------------
  'MAIN
  ' 5.10.2022 add NumLines and NumParams consts to replace hard-coded array bounds
  '-----------------------------------------------------------------------

  Private mnSystemParms, mnSystemLines As Integer

  Private mnNumSystemParms As Integer = 3  ' vs UBound(mnSystemParms) set via init
  Private mnNumSystemLines As Integer = 4  ' vs UBound(mnSystemLines) set via init

  Const mfLOWEST_VALUE As Single = -2.0!
  Const mfCENTER_VALUE As Single = 0.0!
  Const mfHIGHEST_VALUE As Single = 2.0!
  Const mfINCREMENT_VALUE As Single = 1.0!
  Const mfSHORT_ABOVE As Single = 0.0!
  ''' <summary>
  ''' Of these constants, only mfLONG_BELOW is read here. Both paths pass it as the fifth
  ''' FilterSignals argument, so changing it moves signal and plot filtering together.
  ''' </summary>
  Const mfLONG_BELOW As Single = 0.0!

  '-------------------------------------------------------------
  ' 2022.02.28 add declaration for External Indicator
  Dim moInd As New VTIndi110.CBearPower

  ''' <summary>
  ''' One instance serves both paths. Each path passes it to WriteParametersBack before reading any
  ''' parameter.
  ''' </summary>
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

    InitializeDescription("Bear Power Trendline Break", "BEARTLB", "Trendline breaks of the bear power: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
    InitializeSystem(enuSystemClass.enuSystemClassPattern)
    InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
    InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
    Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
    LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
    InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
  End Sub
  ' 2022.02.28 end External Indicator

  '-------------------------------------------------------------

  Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
    ' Records signals for nStartRec to nEndRec without drawing. The period, thresholds and
    ' trendline settings are synced first, then RunSignals, FilterSignals and RecordSignals run in
    ' that order so that only filtered results are recorded.
    Dim sNativeStack As String = ""
    Try
      Dim Results() As CPatternBase.TypePatternResult
      Dim bCreateAvgLine As Boolean = False
      Dim bProhibitSignals As Boolean = True
      Dim bPivotAlert As Boolean
      Dim fLong As Single, fShort As Single
      Dim nPeriod As Integer
      ' Stays Nothing because this path draws nothing. CreatePlot passes its real plot in the same
      ' RunSignals slot.
      Dim oSystemPlot As ZenveLor.CSystemPlotBase = Nothing
      Dim pfActualPriceArray() As Single
      bPivotAlert = False
      '-----------------------------------------------------------------------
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
      ' Slot 0 is the long threshold and slot 1 the short one. CreatePlot reads the same two
      ' slots, which keeps recorded and drawn signals in step.
      fLong = Me.ParameterValue(mnSystemParms + 0)
      fShort = Me.ParameterValue(mnSystemParms + 1)

      '-----------------------------------------------------------------------

      'Build the market array
      If oIndicators.indBearPower(0, oDP.NumRec, oDP.ArrLow, oDP.ArrClose, nPeriod, pfActualPriceArray) Then

        'Copy in the trendline data
        Results = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oSystemPlot, bPivotAlert, moTrendlines, moInd, pfActualPriceArray)

        'Filter the Signals 
        Results = FilterSignals(nStartRec, nEndRec, fLong, fShort, mfLONG_BELOW, bProhibitSignals, oDP, pfActualPriceArray, Results)

        'Record the signals
        RecordSignals(Results, oDP, oSignals, pfActualPriceArray)

      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ' Reached only when the When filter returns True; otherwise the exception passes to the
      ' caller. Err.Number and Err.Description describe the exception caught here.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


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
      ' nStartRec is never assigned, so it stays 0. This path covers bars 0 to NumRec - 1 whatever
      ' range CreateSignals was given.
      Dim nStartRec As Integer, nEndRec As Integer
      bPivotAlert = False
      Dim nStep As Integer = 0
      nEndRec = oDP.NumRec - 1
      ' This True goes to RunSignals, where CreateSignals passes False with no plot.
      bCreateAveageLine = True


      ' Lines are synced here as well as parameters, before any parameter is read.
      WriteParametersBack(Me, moInd, moTrendlines)
      WriteLinesBack(Me, moInd, moTrendlines)

      'no patterns to pass

      'Put the indicator values into nice struct
      '-----------------------------------------------------------------------
      '*** NOTE - For a single Indicator this is correct
      'for more than one indicator - not done this way in templates
      'You have to get the indicator's value before going on to the next
      nPeriod = moInd.ParameterValue(0)

      nLongBelow = Me.ParameterValue(mnSystemParms + 0)
      nShortAbove = Me.ParameterValue(mnSystemParms + 1)


      ' test for bad params smartly and bail out
      If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then
        ' Reached when the period is outside 1 to NumRec; with 50 bars, a period of 50 passes and
        ' 51 exits. When NumRec is 0 or less no period can pass, so empty data also leaves here.
        Exit Sub
      End If

      If oDP.NumRec <= 0 Then Exit Sub

      '------------------------------------------------------
      ' NOTE 2022.02.28 - these vars are bogus, 
      'but someone these must want to be part of the System definition 
      'because the VB6 code shows these in each System (var names vary) 
      'PLUS they appear to be used to set BarsInvalid flags.  
      'I have not seen these used anywhere else
      'Leaving the code here in case they need to be used later... 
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
      If oIndicators.indBearPower(0, oDP.NumRec, oDP.ArrLow, oDP.ArrClose, nPeriod, pfActualPriceArray) Then

        ' Array assignment copies the reference. Both pivot arrays and pfActualPriceArray are one
        ' array, so a write through any of them shows in all three.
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

        ' Passes the pivot arrays and False as the last argument, unlike the regression and
        ' moving-average systems.
        PlotSignals(Results, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, pfActualPriceArray, pfShortPivotArray, LongPivotArray, False)

        'Plot Pivots only on a pivot alert
        If bPivotAlert Then
          PlotPivots(pfActualPriceArray, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, pfShortPivotArray, LongPivotArray, oIndicators)
        End If

      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub


End Class
