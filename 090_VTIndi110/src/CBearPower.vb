' Exposes the library's Bear Power routine as a zero-based chart indicator computed from each
' bar's low and close with one Periods setting. The constructor registers the metadata, the
' parameter and one display line. ValidParameters rejects periods below one. Plot and
' GetEntryFilterData pass identical arguments to indBearPower over every bar: one draws the
' output, and the other returns it as a shared long/short series. Failures are handled by the same
' native-exception filter and logging in every public method.
Imports ZenveLor

Public NotInheritable Class CBearPower
    Inherits ZenveLor.CIndicatorBase

   Public Sub New()
      InitializeDescription("Bear Power", "BEAR", "The low less the exponential average of the close over the periods.")
      InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
      ' The single parameter sits at index 0 with a default of 13; all later reads use
      ' mafParamValue(0).
      InitializeParameters(1, New String() {"Periods"}, _
                           New enuParamType() {enuParamType.enuParamTypePeriod}, _
                           New Single() {13})
      InitializeDisplaySettings(1, New String() {"Bear Power"})
   End Sub

#Region "Indicator Implementation"

   Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                             ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                             ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                             ByVal oSignals As ZenveLor.CVoteLineBase)

      Dim sMethod As String = String.Empty

      Try

         Dim afIndicatorValues() As Single

         With oDP

            ' Only low and close arrays go to the library; a period of 12.5 is rounded by CInt to
            ' 12 (halves go to even). When this returns False the chart is simply left without the
            ' line.
            If oIndicators.indBearPower(0, _
                                        .NumRec, _
                                        .ArrLow(), _
                                        .ArrClose(), _
                                        CInt(mafParamValue(0)), _
                                        afIndicatorValues) Then

               ' The line spans bars 0 through NumRec - 1 and uses display settings index 0.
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

         ' Reached only when FilterNativeException approves the exception; sMethod's final
         ' contents are added after the stack trace.
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

      Dim sMethod As String = String.Empty

      Try

         ' Values from 0 up to just under 1 are rejected; since the return value was never set,
         ' the function returns False along with the message.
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
            ' This must stay in step with the call in Plot so that strategy code sees the same
            ' values that are charted.
            GetEntryFilterData = oIndicators.indBearPower(0, _
                                                          .NumRec, _
                                                          .ArrLow(), _
                                                          .ArrClose(), _
                                                          CInt(mafParamValue(0)), _
                                                          afLongIndicator)
         End With

         ' Assigning the array makes both outputs point to one array, so writing to either changes
         ' both.
         If GetEntryFilterData Then afShortIndicator = afLongIndicator

         ' Set even when the calculation failed.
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
