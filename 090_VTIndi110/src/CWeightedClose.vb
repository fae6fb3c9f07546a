' Computes a weighted close for every bar from its high, low and close and overlays it on the
' price chart, or returns it as entry filter data. Both public paths go through the private
' PlotIndicator, which refuses empty data and calls indWeightedClose; only the Plot path draws. No
' parameters are registered, so ValidParameters has nothing to reject.
Imports ZenveLor.enuLineStyle
Imports ZenveLor

Public NotInheritable Class CWeightedClose
    Inherits CIndicatorBase

    Public Sub New()
        ' The description states the formula; for example, high 12, low 8 and close 10 give (12 +
        ' 8 + 2 * 10) / 4 = 10.
        InitializeDescription("Weighted Close", "WCLOSE", "(high + low + 2 * close) / 4.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Registers one display line, whose settings PlotIndicator reads at index 0.
        InitializeDisplaySettings(1, New String() {"Weighted Close"})
    End Sub

    ' NO PARAMETERS


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDetail As String = String.Empty

        Try

            ' No parameters were registered, so there is nothing to validate.
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                        ByVal oIndicators As CIndicatorLibBase, _
                        ByVal oPlot As CSystemPlotExBase, _
                        ByVal oSignals As CVoteLineBase)
        Dim sDetail As String = String.Empty
        Dim afIndicator() As Single = Nothing

        Try
            ' The return value is ignored; with no records or a failed calculation nothing is
            ' drawn.
            PlotIndicator(oDP, afIndicator, oIndicators, _
                          oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByRef afLongIndicator() As Single, _
                                ByRef afShortIndicator() As Single, _
                                ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDetail As String = String.Empty

        Try
            ' Long and short data share one array.
            bSeperateArrays = False

            ' A False from PlotIndicator, because there are no records or the calculation failed,
            ' returns False before the short array is assigned.
            If Not PlotIndicator(oDP, afLongIndicator, _
                            oIndicators, Nothing, _
                            False) Then Exit Function

            'fill the short filter array, for now make them exactly the same
            ' as the long filter data
            afShortIndicator = afLongIndicator

            ' Both outputs now refer to the same array.
            GetEntryFilterData = True

        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False without touching afIndicator when there are no records; otherwise it returns
    ''' indWeightedClose's result. Drawing happens only when that result and bShouldPlot are both
    ''' True, so GetEntryFilterData may pass Nothing as oPlot. The library receives the arrays in
    ''' the order close, low, high.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, _
                                   ByRef afIndicator() As Single, _
                                   ByVal oIndicators As CIndicatorLibBase, _
                                   ByVal oPlot As CSystemPlotBase, _
                                   ByVal bShouldPlot As Boolean) As Boolean
        ' make sure we have enough data to calculate the indicator
        If oDP.NumRec < 1 Then
            ' do nothing.
            Exit Function
        End If

        ' now calculate the indicator
        PlotIndicator = oIndicators.indWeightedClose( _
                            0, oDP.NumRec, _
                            oDP.ArrClose, _
                            oDP.ArrLow, _
                            oDP.ArrHigh, _
                            afIndicator)

        ' now plot the indicator
        If PlotIndicator And bShouldPlot Then
            ' Overlays bars 0 through NumRec - 1 on the price pane, with no separate autoscale
            ' call.
            Call oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, _
                                          afIndicator, _
                                          manLineColor(0), _
                                          manLineStyle(0), _
                                          manLineWidth(0))
        End If
    End Function
End Class
