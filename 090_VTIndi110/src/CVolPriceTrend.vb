' Wraps the library's volume price trend computation as an accumulation-type indicator, feeding it
' the close and volume series and one period count (default 5). Plot draws the computed series
' across all bars with auto-scaling. GetEntryFilterData returns the same computation as a single
' array for both directions. Both methods use the parameter rounded with CInt, while
' ValidParameters checks the unrounded value.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CVolPriceTrend
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volume Price Trend", "VPT", "Volume times the close's fractional change, summed over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeAccumulation)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {5})
        InitializeDisplaySettings(1, New String() {"Volume Price Trend"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sBuf As String = String.Empty

        Dim afIndicator() As Single

        Try

            With oDP

                ' Close comes before volume in the argument list; nothing is drawn if the
                ' computation reports False.
                If oIndicators.indVolumePriceTrend(0, .NumRec, .ArrClose(), .ArrVolume(), CInt(Me.mafParamValue(0)), afIndicator) = True Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, (afIndicator), Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), (afIndicator), (afIndicator))
                    oPlot.PlotFullScaleAuto((afIndicator), (afIndicator)) 'This auto scales the indicator
                End If

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sBuf As String = String.Empty

        Try

            ' The raw Single is compared, not the CInt value used later: 1.9 fails here although
            ' CInt would make it 2, while 2.4 passes and is computed with 2 periods. Exit Function
            ' returns False with the message set.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)." : Exit Function
            End If

            Return True

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try
    End Function


    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sBuf As String = String.Empty

        Try

            With oDP

                ' On success afShortIndicator is pointed at the same array; on failure it is left
                ' as the caller passed it, and the flag is set to False either way.
                GetEntryFilterData = oIndicators.indVolumePriceTrend(0, .NumRec, .ArrClose(), .ArrVolume(), CInt(Me.mafParamValue(0)), afLongIndicator)
                If GetEntryFilterData = True Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Function

End Class
