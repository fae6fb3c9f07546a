' Wraps the library's Balance of Power routine as a one-parameter chart indicator fed by each
' bar's open, high, low and close. The constructor registers the name, the oscillator type, the
' single Periods parameter and one display line. ValidParameters checks the period before it is
' used. Plot and GetEntryFilterData make the same library call over all NumRec bars: Plot draws
' the result in the chart window, and GetEntryFilterData returns it to strategy code. Each public
' method runs inside an exception filter that logs native failures.
Imports ZenveLor

Public NotInheritable Class CBalanceOfPower
    Inherits ZenveLor.CIndicatorBase

   Public Sub New()
      InitializeDescription("Balance of Power", "BOP", "How far the close ran from the open as a share of the bar's range, averaged over the periods.")
      InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
      ' Periods is parameter index 0, which is why every method reads mafParamValue(0); it
      ' defaults to 14.
      InitializeParameters(1, New String() {"Periods"}, _
                           New enuParamType() {enuParamType.enuParamTypePeriod}, _
                           New Single() {14})
      ' This one display line is index 0 of the manLineColor, manLineStyle and manLineWidth arrays
      ' that Plot reads.
      InitializeDisplaySettings(1, New String() {"Balance of Power"})
   End Sub

#Region "Indicator Implementation"

   Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                             ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                             ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                             ByVal oSignals As ZenveLor.CVoteLineBase)

      ' Starts empty and is handed to FilterNativeException; whatever it holds afterward is
      ' appended to the logged stack text.
      Dim sMethod As String = String.Empty

      Try

         Dim afIndicatorValues() As Single

         With oDP

            ' CInt rounds halves to even, so a validated period of 14.5 is computed as 14. Only
            ' the library fills afIndicatorValues, and when it reports failure nothing is drawn
            ' and nothing is logged.
            If oIndicators.indBalanceOfPower(0, _
                                             .NumRec, _
                                             .ArrOpen(), _
                                             .ArrHigh(), _
                                             .ArrLow(), _
                                             .ArrClose(), _
                                             CInt(mafParamValue(0)), _
                                             afIndicatorValues) Then

               oPlot.PlotFullIndicator(0, .NumRec - 1, _
                                       afIndicatorValues, _
                                       manLineColor(0), _
                                       manLineStyle(0), _
                                       manLineWidth(0), _
                                       afIndicatorValues, _
                                       afIndicatorValues)

               oPlot.PlotFullScaleAuto(afIndicatorValues, afIndicatorValues)

            End If

         End With


      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

         ' Only exceptions for which the When filter returns True land here; any other exception
         ' propagates to the caller.
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

   End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

      Dim sMethod As String = String.Empty

      Try

         ' The function result defaults to False, so leaving through this branch rejects the
         ' parameters: 0.5 fails, while 1 or more passes.
         If mafParamValue(0) < 1 Then

            sErrorDescription = "Periods cannot be less than one (1)."
            Exit Function

         Else

            ValidParameters = True

         End If


      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

	End Function

	Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                ByRef afLongIndicator() As Single, _
                                                ByRef afShortIndicator() As Single, _
                                                ByRef bSeperateArrays As Boolean) As Boolean

      Dim sMethod As String = String.Empty

      Try

         With oDP

            ' The library's success flag becomes the return value directly, so a failed
            ' calculation returns False without logging.
            GetEntryFilterData = oIndicators.indBalanceOfPower(0, _
                                                               .NumRec, _
                                                               .ArrOpen(), _
                                                               .ArrHigh(), _
                                                               .ArrLow(), _
                                                               .ArrClose(), _
                                                               CInt(mafParamValue(0)), _
                                                               afLongIndicator)
         End With

         ' Arrays are references, so the short output becomes the same array as the long one
         ' rather than a copy; on failure the caller's short array is left as it was.
         If GetEntryFilterData Then afShortIndicator = afLongIndicator

         bSeperateArrays = False


      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

	End Function

#End Region

End Class
