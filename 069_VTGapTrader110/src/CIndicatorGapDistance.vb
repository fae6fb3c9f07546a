' Plots one value per bar and supplies the same values as entry-filter data: the bar's close less
' the previous daily close from modGapTraderUtils.PrevClose. Plot and GetEntryFilterData both
' compute it through indGap, so the chart and the filter see the same numbers. The indicator takes
' no parameters.
Option Strict On
Option Explicit On

Public Class CIndicatorGapDistance : Inherits ZenveLor.CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Gap Distance", "GAP_DIST", "How far the close still is from filling the opening gap: the close less the previous daily close.")
    InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypeZeroBased)
    InitializeParameters(0, New String() {}, New ZenveLor.enuParamType() {}, New Single() {})
    InitializeDisplaySettings(1, New String() {"Gap Distance"})
  End Sub

  Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
    Dim sNativeStack As String = String.Empty
    Try
      Dim afValues() As Single = indGap(oDP)

      ' Plotting starts at bar 1 because bar 0 has no previous day and keeps only the default 0.
      oPlot.PlotFullIndicator(1, oDP.NumRec - 1, afValues, manLineColor(0), manLineStyle(0), manLineWidth(0), afValues, afValues)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      ' With fewer than two records no bar gets a value, so no data is returned. After a logged
      ' exception the function also returns False, the default of its return value.
      If oDP.NumRec < 2 Then Return False

      afLongIndicator = indGap(oDP)
      ' Long and short refer to the same array, which is why the separate-arrays flag is False.
      afShortIndicator = afLongIndicator
      bSeperateArrays = False
      Return True

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' One value a bar; the first bar has no previous day and stays 0.
  ''' </summary>
  Private Function indGap(ByVal oDP As ZenveLor.CNSDPBase) As Single()
    Dim afValues(oDP.NumRec - 1) As Single
    Dim nRec As Integer

    For nRec = 1 To oDP.NumRec - 1
      ' For example, a close of 105 against a previous daily close of 100 gives 5. A negative
      ' value means the close is below that previous close.
      afValues(nRec) = oDP.Close(nRec) - modGapTraderUtils.PrevClose(oDP, nRec)
    Next nRec

    Return afValues
  End Function

End Class
