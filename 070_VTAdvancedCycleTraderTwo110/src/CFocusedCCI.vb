' Exposes the focused CCI as a plotted oscillator and as an entry filter. The constructor
' registers the indicator name, oscillator type, two period parameters defaulting to 10 and 48,
' and one plot line. Plot and GetEntryFilterData each create a CACT2IndicatorLib and run
' indFocusedCCI over bars 0 to NumRec - 1, with both parameters passed through CInt.
' ValidParameters checks the same two values.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CFocusedCCI
  Inherits CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Focused CCI", "FCCI", "CCI of the cycle-focused typical price, with its length taken from the measured dominant cycle.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
    ' Index 0 is the minimum period and index 1 the maximum, read as mafParamValue(0) and
    ' mafParamValue(1) by the other members.
    InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 48})
    InitializeDisplaySettings(1, New String() {"Focused CCI"})
  End Sub

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim strNativeErrorInfo As String = String.Empty

    Try
      ' Declare arrays to hold indicator values...
      Dim afFocusedCCI() As Single
      Dim afFilterData(2) As Single, asFilterLabels(2) As String

      Dim oIndLib As New CACT2IndicatorLib

      With oDP
        '
        ' Use default case of setting first color/style for each of indicator plots
        '
        If oIndLib.indFocusedCCI(0, .NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), .ArrHigh(), .ArrLow(), .ArrClose(), afFocusedCCI) Then
          oPlot.PlotFullIndicator(0, .NumRec - 1, afFocusedCCI, manLineColor(0), _
                                     manLineStyle(0), manLineWidth(0), afFocusedCCI, afFocusedCCI)

          afFilterData(0) = 100
          afFilterData(1) = 0
          afFilterData(2) = -100

          asFilterLabels(0) = "100"
          asFilterLabels(1) = "0"
          asFilterLabels(2) = "-100"

          ' Draws reference lines at 100, 0 and -100 with matching labels, in the palette's scale
          ' colour.
          oPlot.PlotFullScaleCustom(3, afFilterData, asFilterLabels, afFocusedCCI, afFocusedCCI, False, oPlot.Palette(enuPCDPalette.enuPalScale))

        End If
      End With
      oIndLib = Nothing

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try

      ' Checks run in order, and the first failure sets the message. Min 10 with Max 10 passes the
      ' first two and fails the third. The first two mirror CalculatePeriod's own limits.
      If mafParamValue(0) < 2 Then
        sErrorDescription = "Min Periods cannot be less than two (2)."
        Return False

      ElseIf mafParamValue(1) < 3 Then
        sErrorDescription = "Max Periods cannot be less than three (3)."
        Return False

      ElseIf mafParamValue(1) <= mafParamValue(0) Then
        sErrorDescription = "Max Periods must be greater than Min Periods."
        Return False

      Else
        Return True
      End If

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

  End Function

  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim oACT2lib As New CACT2IndicatorLib

      With oDP
        ' If Min Periods is not positive, nothing is computed: the result stays False and the
        ' ByRef arguments are left untouched.
        If mafParamValue(0) > 0 Then
          GetEntryFilterData = oACT2lib.indFocusedCCI(0, .NumRec, CInt(mafParamValue(0)), _
                                CInt(mafParamValue(1)), _
                                .ArrHigh, .ArrLow, .ArrClose, _
                                afLongIndicator)
          If GetEntryFilterData Then
            ' Arrays are reference types, so both outputs refer to one array.
            afShortIndicator = afLongIndicator
          End If

          bSeperateArrays = False
        End If
      End With
      oACT2lib = Nothing

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

    Return GetEntryFilterData

  End Function

End Class
