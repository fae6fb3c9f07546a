' Computes the percent rate of change of the close over one period count, then either plots it
' against fixed levels or returns it as entry-filter data. The constructor registers the single
' Periods parameter with a default of 12. ValidParameters requires it to be at least 1. Plot and
' GetEntryFilterData both pass it, rounded by CInt, to indPriceRateOfChange over all records from
' index 0.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CPriceRateChange
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Price Rate of Change", "ROC", "The percent change of the close over the periods.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
    InitializeParameters(1, New String() {"Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod}, _
                         New Single() {12})
    InitializeDisplaySettings(1, New String() {"ROC"})
  End Sub

  Public Overrides Sub Plot( _
  ByVal oDP As CNSDPBase, _
  ByVal oIndicators As CIndicatorLibBase, _
  ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

    Dim afTmp() As Single
    Dim afCustomY(2) As Single
    Dim asCustomYText(2) As String
    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      With oDP
        If oIndicators.indPriceRateOfChange( _
          0, .NumRec, _
          .ArrClose, _
          CInt(mafParamValue(0)), _
          afTmp _
        ) Then
          ' Drawn across every record, 0 to NumRec - 1, with the ROC series itself also passed as
          ' both trailing arrays.
          oPlot.PlotFullIndicator(0, .NumRec - 1, afTmp, _
            manLineColor(0), _
            manLineStyle(0), _
            manLineWidth(0), afTmp, afTmp)

          ' Plot Custom +10/-10 indications
          afCustomY(2) = 10
          ' The level arrays are filled low to high, -10, 0 and 10, and the texts at the same
          ' indexes label them; Dim (2) gives indexes 0 to 2, which matches the count of 3 passed
          ' to PlotFullScaleCustom.
          afCustomY(1) = 0
          afCustomY(0) = -10
          asCustomYText(2) = "10"
          asCustomYText(1) = "0"
          asCustomYText(0) = "-10"
          ' The custom scale takes its colour from the palette's scale entry and uses the ROC
          ' series for both data arrays.
          oPlot.PlotFullScaleCustom(3, afCustomY, asCustomYText, afTmp, afTmp, False, oPlot.Palette(enuPCDPalette.enuPalScale))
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
      ' A value below 1, e.g. 0.5, sets the message and returns the default False.
      If mafParamValue(0) < 1 Then
        sErrorDescription = "Periods cannot be less than one (1)."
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
        GetEntryFilterData = oIndicators.indPriceRateOfChange( _
          0, .NumRec, _
          .ArrClose, _
          CInt(mafParamValue(0)), _
          afLongIndicator _
        )
        ' The short side gets the same array reference as the long side, and only when the
        ' calculation succeeded; bSeperateArrays is set False even on failure.
        If GetEntryFilterData Then afShortIndicator = afLongIndicator
        bSeperateArrays = False
      End With

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function
End Class
