' Computes a linearly weighted moving average of the close over a configurable period (default 20)
' and overlays it on the price chart or returns it as entry filter data. Plot and
' GetEntryFilterData each call indWeightedMovAvg directly with the period from mafParamValue(0),
' with no shared helper and no record-count guard. ValidParameters only requires the period to be
' at least 1.
Imports ZenveLor.enuLineStyle
Imports ZenveLor

Public NotInheritable Class CWeightedMovAvg
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Weighted Moving Average", "WMA", "Linearly weighted moving average of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' The single period lives at mafParamValue(0) as a Single and is converted with CInt
        ' before each use.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"WMA"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                        ByVal oIndicators As CIndicatorLibBase, _
                        ByVal oPlot As CSystemPlotExBase, _
                        ByVal oSignals As CVoteLineBase)
        Dim sDetail As String = String.Empty
        Dim afIndicator() As Single = Nothing
        ' CInt rounds to the nearest whole number with halves going to even, so 20.4 and 20.5 both
        ' become 20 and 21.5 becomes 22. The series is recomputed on every Plot call and drawn on
        ' the price pane only when indWeightedMovAvg returns True.
        Try
            '----------------------------------------------------------
            With oDP

                ' now calculate the indicator array
                '     Execute the indicator (need to do w/each plot)
                If oIndicators.indWeightedMovAvg( _
                    0, .NumRec, .ArrClose, CInt(mafParamValue(0)), _
                    afIndicator) Then

                    ' now plot the indicator
                    Call oPlot.PlotPriceIndicator(0, .NumRec - 1, _
                                                 afIndicator, _
                                                  manLineColor(0), _
                                                  manLineStyle(0), _
                                                  manLineWidth(0))
                End If
            End With
            '----------------------------------------------------------
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            ' Runs only when the native-exception filter accepts the exception, after which the
            ' stack trace and sDetail are logged.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDetail As String = String.Empty

        ' A period of 0.5 fails and leaves the result False through Exit Try; 1 or more passes,
        ' and a value such as 1.4 becomes 1 once CInt converts it.
        Try
            '---------------------------------------
            ' VERIFY THE INPUT FIELDS
            If mafParamValue(0) < 1 Then
                sErrorDescription = "Periods cannot be less than one (1)."
                Exit Try
            End If

            ' PASSED ALL TESTS
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByRef afLongIndicator() As Single, _
                                ByRef afShortIndicator() As Single, _
                                ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDetail As String = String.Empty

        Try

            ' The return value is indWeightedMovAvg's own result, with no check for zero records
            ' before the call.
            With oDP

          ' NOW CALCULATE THE MA
            GetEntryFilterData = oIndicators.indWeightedMovAvg( _
                0, .NumRec, _
                .ArrClose, CInt(mafParamValue(0)), _
                afLongIndicator)

            End With

            ' THE LONG AND SHORT DATA WILL BE THE SAME
            afShortIndicator = afLongIndicator
            ' The short array and bSeperateArrays are set even when the calculation returned
            ' False, so in that case afShortIndicator holds whatever afLongIndicator holds.
            bSeperateArrays = False
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            ' Logged only when the filter accepts the exception.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function
End Class
