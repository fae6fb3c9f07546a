' Wraps CACT2IndicatorLib.indFocusedRelStrengthIndex as an oscillator with two period parameters:
' Min Periods (default 10) and Max Periods (default 48). GetEntryFilterData runs the library over
' every record's close and returns its success flag. Plot calls GetEntryFilterData and draws the
' line only when that flag is True.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CFocusedRelStrengthIndex
  Inherits CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Focused RSI", "FRSI", "RSI of the cycle-focused close, with its smoothing taken from the measured dominant cycle.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
    InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 48})
    InitializeDisplaySettings(1, New String() {"Focused RSI"})
  End Sub

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim afLong() As Single = Nothing, afShort() As Single = Nothing

      ' The literal False reaches the ByRef parameter through a temporary, so the flag set inside
      ' is discarded. Plot uses only afLong.
      If GetEntryFilterData(oDP, oIndicators, afLong, afShort, False) Then
        oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLong, manLineColor(0), manLineStyle(0), manLineWidth(0), afLong, afLong)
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
        ' CInt rounds each Single parameter to the nearest whole number, with halves going to the
        ' even one, so 10.5 becomes 10 and 48.6 becomes 49.
        GetEntryFilterData = oACT2lib.indFocusedRelStrengthIndex(0, .NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), .ArrClose, afLongIndicator)
        afShortIndicator = afLongIndicator
        bSeperateArrays = False
      End With

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

    ' The function name holds the result. If the library call throws before assigning it, the
    ' logged exception ends with False.
    Return GetEntryFilterData

  End Function

End Class
