' Computes the relative volatility index of the close, then either plots it or returns it as
' entry-filter data. The constructor registers Periods (default 14) and Standard Deviation Periods
' (default 10). ValidParameters requires both to be at least 2. Plot and GetEntryFilterData both
' pass them, rounded by CInt, to indRelativeVolatilityIndex over all records from index 0, slot 0
' before slot 1.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CRelativeVolatilityIndex
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Relative Volatility Index", "RVI", "Dorsey's relative volatility index: the RSI formula on the standard deviation of the close.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
    InitializeParameters(2, New String() {"Periods", "Standard Deviation Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {14, 10})
    InitializeDisplaySettings(1, New String() {"RVI"})
  End Sub

  Public Overrides Sub Plot( _
  ByVal oDP As CNSDPBase, _
  ByVal oIndicators As CIndicatorLibBase, _
  ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

    Dim sCodeLocation As String
    Dim afTmp() As Single

    sCodeLocation = ""

    Try
      With oDP
        ' Nothing is drawn when the call returns False; otherwise the line covers every record
        ' from 0 to NumRec - 1.
        If oIndicators.indRelativeVolatilityIndex( _
         0, .NumRec, .ArrClose, CInt(mafParamValue(0)), _
            CInt(mafParamValue(1)), afTmp _
          ) Then
          oPlot.PlotFullIndicator(0, .NumRec - 1, afTmp, _
            manLineColor(0), _
            manLineStyle(0), _
            manLineWidth(0), afTmp, afTmp)
          ' Scaling is given the RVI series alone, passed as both arrays.
          oPlot.PlotFullScaleAuto(afTmp, afTmp)
        End If
      End With

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      ' The two checks are independent, so the defaults 14 and 10 pass, and a value below 2 in
      ' either slot, e.g. 1, sets that slot's message and returns the default False.
      If mafParamValue(0) < 2 Then
        sErrorDescription = "Periods cannot be less than two (2)."
        Exit Function
      End If

      If mafParamValue(1) < 2 Then
        sErrorDescription = "Standard Deviation Periods cannot be less than two (2)."
        Exit Function
      End If

      ValidParameters = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      ' Exceptions accepted by the filter are logged, and the function then ends with the default
      ' False.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function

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
      With oDP
        GetEntryFilterData = oIndicators.indRelativeVolatilityIndex( _
          0, .NumRec, .ArrClose, CInt(mafParamValue(0)), _
              CInt(mafParamValue(1)), afLongIndicator _
        )
        ' The short side shares the long side's array only when the call succeeded;
        ' bSeperateArrays False tells the caller that one series serves both sides.
        If GetEntryFilterData Then afShortIndicator = afLongIndicator
        bSeperateArrays = False
      End With

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function
End Class
