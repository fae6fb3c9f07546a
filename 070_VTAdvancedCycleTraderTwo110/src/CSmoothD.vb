' Wraps CACT2IndicatorLib.indSmoothD, which fills two arrays from the close through the ByRef
' outputs. There are three period parameters, with defaults of 10, 48 and 5. Plot calls
' GetEntryFilterData and, only when the library reports success, draws afLongIndicator with
' display settings 0 (SmoothD) and afShortIndicator with settings 1 (Trigger).
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CSmoothD
  Inherits CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("SmoothD", "SmoothD", "Short OptiSmooth of the close less the long one, with a trigger line that smooths the difference again.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
    InitializeParameters(3, New String() {"Short Periods", "Long Periods", "Trigger Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 48, 5})
    InitializeDisplaySettings(2, New String() {"SmoothD", "Trigger"})
  End Sub

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim afLong() As Single = Nothing, afShort() As Single = Nothing

      If GetEntryFilterData(oDP, oIndicators, afLong, afShort, False) Then
        oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLong, manLineColor(0), manLineStyle(0), manLineWidth(0), afLong, afLong)
        ' This line takes the color, style and width of display index 1, so the Trigger settings
        ' apply to afShort.
        oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShort, manLineColor(1), manLineStyle(1), manLineWidth(1), afLong, afLong)
      End If

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim oACT2lib As New CACT2IndicatorLib

      With oDP
        ' CInt rounds each period parameter to the nearest whole number, with halves going to the
        ' even one. Both output arrays come back through the ByRef parameters.
        GetEntryFilterData = oACT2lib.indSmoothD(0, .NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), CInt(mafParamValue(2)), .ArrClose, afLongIndicator, afShortIndicator)
        ' Unlike the single-line wrappers, the two directions get distinct arrays, so the flag is
        ' True.
        bSeperateArrays = True
      End With

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

    ' A logged exception raised before the library assigns the result leaves the default False,
    ' which is returned here.
    Return GetEntryFilterData

  End Function

End Class
