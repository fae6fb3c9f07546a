' Computes the price oscillator from the close, then either draws it or hands it to the caller as
' entry-filter data. The constructor registers two period parameters, 10 and 30 by default.
' ValidParameters checks them, and Plot and GetEntryFilterData both read them from mafParamValue,
' index 0 as the short period and index 1 as the long one. Both paths run indPriceOscillator over
' every record from index 0, so the same parameters give the same series.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CPriceOscillator
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Price Oscillator", "PRO", "The short less the long moving average of the close.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
    InitializeParameters(2, New String() {"Short Periods", "Long Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {10, 30})
    InitializeDisplaySettings(1, New String() {"Price Oscillator"})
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
        ' CInt rounds the Single parameters to the nearest integer, ties to even, so 10.5 becomes
        ' 10 and 11.5 becomes 12; nothing is drawn when the library call returns False.
        If oIndicators.indPriceOscillator( _
          0, .NumRec, .ArrClose, _
          CInt(mafParamValue(0)), _
          CInt(mafParamValue(1)), afTmp _
        ) Then
          ' The series is drawn from record 0 to NumRec - 1 and is also given as both trailing
          ' arrays and to PlotFullScaleAuto, so this one series is the only data offered for
          ' scaling.
          oPlot.PlotFullIndicator(0, .NumRec - 1, afTmp, _
            manLineColor(0), _
            manLineStyle(0), _
            manLineWidth(0), afTmp, afTmp)
          oPlot.PlotFullScaleAuto(afTmp, afTmp)
        End If
      End With

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      ' Only exceptions accepted by FilterNativeException are caught here; they are logged with
      ' sCodeLocation appended after the managed stack trace.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      ' Checks run in order, and the first failure sets sErrorDescription and leaves with the
      ' default False; e.g. short 30, long 10 passes the first two checks and stops at the third.
      If mafParamValue(0) < 1 Then
        sErrorDescription = "Short Periods cannot be less than one (1)."
        Exit Function
      End If

      If mafParamValue(1) < 1 Then
        sErrorDescription = "Long Periods cannot be less than one (1)."
        Exit Function
      End If

      If mafParamValue(0) >= mafParamValue(1) Then
        sErrorDescription = "Short Periods cannot equal or be greater than Long Periods."
        Exit Function
      End If

      ValidParameters = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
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
        GetEntryFilterData = oIndicators.indPriceOscillator( _
          0, .NumRec, .ArrClose, _
            CInt(mafParamValue(0)), _
            CInt(mafParamValue(1)), _
            afLongIndicator _
        )
        ' Arrays are reference types, so the short side gets the same array as the long side
        ' rather than a copy; bSeperateArrays False tells the caller that one series serves both
        ' sides, and it is set even when the calculation fails.
        If GetEntryFilterData Then afShortIndicator = afLongIndicator
        bSeperateArrays = False
      End With

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function
End Class
