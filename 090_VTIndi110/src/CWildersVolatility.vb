' Computes Wilder's average true range from each bar's high, low and close over a configurable
' period (default 14) and draws it in its own autoscaled pane or returns it as entry filter data.
' Plot and GetEntryFilterData call indWildersVolatility directly with the period from
' mafParamValue(0) converted by CInt, with no shared helper or record-count guard. ValidParameters
' requires at least two periods.
Imports ZenveLor.enuLineStyle
Imports ZenveLor

Public NotInheritable Class CWildersVolatility
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Wilders Volatility", "ATR", "Wilder's average true range.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        ' Registers one period parameter with a default of 14, read back at mafParamValue(0).
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"ATR"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                        ByVal oIndicators As CIndicatorLibBase, _
                        ByVal oPlot As CSystemPlotExBase, _
                        ByVal oSignals As CVoteLineBase)
        Dim sDetail As String = String.Empty
        Dim afIndicator() As Single = Nothing
        ' Recomputed on every Plot call; both drawing calls run only when indWildersVolatility
        ' returns True, and the one series fills every array argument.
        Try
            '----------------------------------
            With oDP
                ' now calculate the indicator array
                If oIndicators.indWildersVolatility(0, .NumRec, _
                    .ArrHigh, .ArrLow, .ArrClose, _
                    CInt(mafParamValue(0)), _
                    afIndicator) Then

                    ' now plot the indicator
                    Call oPlot.PlotFullIndicator(0, .NumRec - 1, _
                                                 afIndicator, _
                                                  manLineColor(0), _
                                                  manLineStyle(0), _
                                                  manLineWidth(0), _
                                                  afIndicator, _
                                                  afIndicator)
                    ' Autoscales the ATR pane to the computed series.
                    Call oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
                End If

            End With
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDetail As String = String.Empty

        ' Exit Try skips the True assignment, so a period of 1 returns False with the message set
        ' and 2 or more passes. A value such as 2.5 passes here and CInt later turns it into 2.
        Try
            'verify the periods here
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)."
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
            With oDP
                ' The library's result becomes the return value directly.
                GetEntryFilterData = oIndicators.indWildersVolatility( _
                                0, .NumRec, _
                                   .ArrHigh, .ArrLow, .ArrClose, _
                                   CInt(mafParamValue(0)), _
                                   afLongIndicator)
            ' The short array is assigned only on success, so on False afShortIndicator is left as
            ' the caller passed it.
            If GetEntryFilterData Then
                ' THE LONG AND SHORT DATA WILL BE THE SAME
                afShortIndicator = afLongIndicator
            End If
            ' Cleared on both outcomes, since long and short never differ.
            bSeperateArrays = False

            End With


        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            ' Reached only when the filter accepts the exception; the stack trace and sDetail are
            ' logged.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function
End Class
