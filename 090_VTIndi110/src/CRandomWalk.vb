' Computes the random walk index of the highs and of the lows, then either plots both lines or
' returns them as separate long and short entry-filter arrays. Plot and GetEntryFilterData both
' delegate to the private PlotIndicator. PlotIndicator repeats the period checks, calls
' indRandomWalk and draws only when asked to and when the call succeeded. The two constants name
' the parameter slots, so every read of the min and max periods goes through the same indexes.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CRandomWalk
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Random Walk Index", "RWI", "Poulos' random walk index of the highs and of the lows.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
    InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {2, 20})
    InitializeDisplaySettings(2, New String() {"RWI High", "RWI Low"})
  End Sub

  Private Const mnPARAM_MIN_PERIODS As Integer = 0
  Private Const mnPARAM_MAX_PERIODS As Integer = 1

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      ' Both periods need to be at least 2, so the defaults 2 and 20 pass; PlotIndicator repeats
      ' the same checks before computing.
      If mafParamValue(mnPARAM_MIN_PERIODS) < 2 Then
        sErrorDescription = "Min Periods must be greater than one (1)."
        Exit Function
      End If

      If mafParamValue(mnPARAM_MAX_PERIODS) < 2 Then
        sErrorDescription = "Max Periods must be greater than one (1)."
        Exit Function
      End If

      ValidParameters = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function

  Public Overrides Sub Plot( _
    ByVal oDP As CNSDPBase, _
    ByVal oIndicators As CIndicatorLibBase, _
    ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim sCodeLocation As String
    Dim afHigh() As Single
    Dim afLow() As Single

    sCodeLocation = ""

    Try
      ' The high and low arrays are local, so Plot only draws and keeps nothing it computed.
      Call PlotIndicator(oDP, afHigh, afLow, oIndicators, oPlot, True)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData( _
    ByVal oDP As CNSDPBase, _
    ByVal oIndicators As CIndicatorLibBase, _
    ByRef afLongIndicator() As Single, _
    ByRef afShortIndicator() As Single, _
    ByRef bSeperateArrays As Boolean _
  ) As Boolean

    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      ' True tells the caller the two arrays differ: the long side gets the RWI of the highs and
      ' the short side the RWI of the lows. oPlot is passed as Nothing with bShouldPlot False, so
      ' the drawing block never runs.
      bSeperateArrays = True
      GetEntryFilterData = PlotIndicator(oDP, afLongIndicator, afShortIndicator, oIndicators, Nothing, False)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function

  Private Function PlotIndicator( _
    ByVal oDP As CNSDPBase, _
    ByRef afRWIHigh() As Single, _
    ByRef afRWILow() As Single, _
    ByVal oIndicators As CIndicatorLibBase, _
    ByVal oPlot As CSystemPlotBase, _
    ByVal bShouldPlot As Boolean _
  ) As Boolean
    Dim afClose() As Single

    ' Each guard returns the default False before indRandomWalk runs, leaving the output arrays
    ' untouched.
    If oDP.NumRec < 0 Then Exit Function
    If mafParamValue(mnPARAM_MIN_PERIODS) < 2 Then Exit Function
    If mafParamValue(mnPARAM_MAX_PERIODS) < 2 Then Exit Function
    ' The larger period must not exceed NumRec - 1: with a max of 20, 21 records proceed but 20
    ' records stop here, and with zero records any valid period stops here too.
    If Math.Max(mafParamValue(mnPARAM_MIN_PERIODS), mafParamValue(mnPARAM_MAX_PERIODS)) > oDP.NumRec - 1 Then Exit Function

    PlotIndicator = oIndicators.indRandomWalk( _
        0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, _
        CInt(mafParamValue(mnPARAM_MIN_PERIODS)), CInt(mafParamValue(mnPARAM_MAX_PERIODS)), _
        afRWIHigh, afRWILow, afClose _
    )

    If PlotIndicator And bShouldPlot Then
      ' indicator plots
      oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afRWIHigh, manLineColor(0), manLineStyle(0), manLineWidth(0), afRWILow, afRWIHigh)
      oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afRWILow, manLineColor(1), manLineStyle(1), manLineWidth(1), afRWILow, afRWIHigh)
      '  PLOT AS AUTO
      oPlot.PlotFullScaleAuto(afRWILow, afRWIHigh)

    End If
  End Function
End Class
