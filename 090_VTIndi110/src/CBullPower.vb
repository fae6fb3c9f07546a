' Turns the library's Bull Power calculation into a zero-based indicator driven by each bar's high
' and close over one Periods setting. Construction registers the description, type, parameter and
' a single display line. Callers should validate first, because ValidParameters is the only place
' periods below one are refused. Plot sends the indBullPower output to the chart.
' GetEntryFilterData sends the same output to strategy code as one array shared by long and short.
' Each method traps native exceptions through FilterNativeException and logs them with the text
' gathered in sMethod.
Imports ZenveLor

Public NotInheritable Class CBullPower
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Bull Power", "BULL", "The high less the exponential average of the close over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Periods is index 0 with a default of 13; the same index is read in Plot and
        ' GetEntryFilterData.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {13})
        InitializeDisplaySettings(1, New String() {"Bull Power"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                             ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                             ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                             ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sMethod As String = String.Empty

        Try

            Dim afIndicatorValues() As Single

            With oDP


                ' Passes highs, not lows, alongside closes. CInt turns a period of 13.5 into 14,
                ' because halves round to even. A False result skips drawing without any error
                ' being logged.
                If oIndicators.indBullPower(0, _
                                            .NumRec, _
                                            .ArrHigh(), _
                                            .ArrClose(), _
                                            CInt(mafParamValue(0)), _
                                            afIndicatorValues) Then

                    ' The output is drawn over all bars from 0 to NumRec - 1 using line settings
                    ' 0. The scale is then fitted to the same array.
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

            ' The When clause decides whether this handler runs, so unfiltered exceptions escape
            ' Plot.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                           ControlChars.CrLf & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                           sMethod, False)

        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sMethod As String = String.Empty

        Try

            ' A period under 1, such as 0.9, leaves the default False result and sets the message;
            ' 1 and above return True.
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
                ' The arguments match Plot's call, so the filter values equal the plotted line.
                GetEntryFilterData = oIndicators.indBullPower(0, _
                                                              .NumRec, _
                                                              .ArrHigh(), _
                                                              .ArrClose(), _
                                                              CInt(mafParamValue(0)), _
                                                              afLongIndicator)
            End With

            ' Arrays are reference types, so the long and short outputs end up as one shared
            ' array; if the calculation fails, afShortIndicator keeps whatever the caller passed
            ' in.
            If GetEntryFilterData Then afShortIndicator = afLongIndicator

            ' False is reported whether or not the calculation succeeded.
            bSeperateArrays = False


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                           ControlChars.CrLf & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                           sMethod, False)

        End Try

    End Function

End Class
