Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTUtil110

''' <summary>
''' Forecast oscillator over closing prices. Parameter 0 is the period count and parameter 1 the
''' forecast offset; both are rounded to Integer before use.
''' </summary>
Public Class CForecastOscillator
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Forecast Oscillator", "FOSC", "The close's percent distance from its linear regression forecast, with a trigger line.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
    InitializeParameters(2, New String() {"Periods", "Trigger Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {14, 3})
    InitializeDisplaySettings(2, New String() {"Forecast Oscillator", "Trigger"})
  End Sub

  ''' <summary>
  ''' Equals Single.MinValue, the most negative finite Single.
  ''' </summary>
  Public Const FLT_FLOOR As Single = -3.4028235E+38

  ''' <summary>
  '''   True if the parameters specified to this object are valid.
  ''' </summary>
  Public Overrides Function ValidParameters( _
      ByRef sErrorDescription As String) As Boolean

    Dim sNative As String = String.Empty

    Try
      ' Fewer than two periods is rejected, so both 1 and 0 fail.
      If ParameterValue(0) >= 2 Then
        ValidParameters = True
      Else
        sErrorDescription = "Periods cannot be less than two."
        ValidParameters = False
      End If

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      ' The filter runs before the stack unwinds, so GetExceptionPointers still describes the
      ' live exception and sNative holds its details here. Other exceptions reach the caller.
      ' After a logged exception the function returns its default, False.
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Function

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotExBase, _
                            ByVal oSignals As CVoteLineBase)

    Dim sNative As String = String.Empty

    Try
      Dim afClose() As Single
      Dim afPriorOutput() As Single
      Dim iTimePeriods As Integer
      Dim iForecast As Integer
      Dim afALMAMax() As Single
      Dim afALMAMin() As Single
      Dim afFOsc() As Single

      ' CInt rounds halves to even, so a period value of 2.5 becomes 2.
      iTimePeriods = CInt(ParameterValue(0))
      iForecast = CInt(ParameterValue(1))

      afClose = oDP.ArrClose()

      With oDP
        ' The oscillator covers indexes 0 through NumRec - 1. When the call returns False,
        ' nothing is drawn.
        If oIndicators.indForecastOscillator(0, .NumRec - 1, _
                                             iTimePeriods, iForecast, _
                                             afClose, afPriorOutput, afFOsc) Then

          ' Min and max are taken across both output series, so the two lines share one vertical
          ' scale.
          afALMAMin = oIndicators.indMinArray(0, oDP.NumRec, afPriorOutput, afFOsc)
          afALMAMax = oIndicators.indMaxArray(0, oDP.NumRec, afPriorOutput, afFOsc)

          ' Each line starts at its own first bar. With 14 periods and a forecast of 3, the
          ' first line starts at bar 14 and the second at bar 16.
          oPlot.PlotFullIndicator(iTimePeriods, .NumRec - 1, _
                                  afPriorOutput, ManLineColor(0), LineStyle(0), LineWidth(0), _
                                  afALMAMin, afALMAMax)
          oPlot.PlotFullIndicator(iTimePeriods + iForecast - 1, .NumRec - 1, _
                                  afFOsc, ManLineColor(1), LineStyle(1), LineWidth(1), _
                                  afALMAMin, afALMAMax)
          oPlot.PlotFullScaleAuto(afALMAMin, afALMAMax)
        End If
      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try
  End Sub

  ''' <summary>
  ''' Client System entry filter support.  This is where the object places
  ''' it's calculation results in arrays, etc.  EA Studio will look for
  ''' devx_GetEntryFilterData to become ACSELL_GetEntryFilterData.
  ''' See object callable routine ACSELL_GetEntryFilterData in your
  ''' VoteTronic compatible object.  Your object MUST implement the
  ''' devx_GetEntryFilterData routine if you wish to make your indicator object
  ''' callable from the System entry filter and signal generator.
  ''' It's also very beneficial for device interface developers to customize
  ''' the structures in the underlying NeuroShell code in CClientSystem.vb
  ''' They normally will make their indicator data available from their
  ''' device at the same time they are selling it, putting into your EA Studio
  ''' object route where you want either additional Filter Entry capability,
  ''' or a Signal Trigger such as SharpCharts recognoizes, or both.  This makes
  ''' for a nice additional revenue source by coding a very simple set of
  ''' routines, all of which are taken to the set at a very high level by simpling using
  ''' your device data in your .DLL.
  ''' </summary>
  ''' <param name="oDP">Callers data pointer</param>
  ''' <param name="afLongIndicator">Long ODs array -- fill if available else return false</param>
  ''' <param name="afShortIndicator">Short ODs array -- fill if available else return false</param>
  ''' <param name="bSeperateArrays">(Currently must be false)</param>
  ''' <returns>True if arrays have valid data.  False if not.</returns>
  Public Overrides Function GetEntryFilterData( _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByRef afLongIndicator() As Single, _
      ByRef afShortIndicator() As Single, _
      ByRef bSeperateArrays As Boolean) As Boolean

    Dim sNative As String = String.Empty

    Try
      Dim afClose() As Single
      Dim afPriorOutput() As Single
      Dim afFOsc() As Single
      Dim bRes As Boolean
      Dim iTimePeriods As Integer
      Dim iForecast As Integer

      ' These are the same parameter conversions Plot uses, so the filter sees the values that
      ' are drawn.
      iTimePeriods = CInt(ParameterValue(0))
      iForecast = CInt(ParameterValue(1))
      afClose = oDP.ArrClose()
      With oDP
        bRes = oIndicators.indForecastOscillator(0, .NumRec - 1, _
                                                 iTimePeriods, iForecast, _
                                                 afClose, afPriorOutput, afFOsc)
        ' The filter data is the first plotted series, afPriorOutput, not afFOsc. Long and short
        ' get separate clones, so changing one leaves the other intact.
        afLongIndicator = CType(afPriorOutput.Clone, Single())
        afShortIndicator = CType(afPriorOutput.Clone, Single())
        bSeperateArrays = False
        GetEntryFilterData = bRes
      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try
  End Function

End Class
