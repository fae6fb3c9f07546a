' Wraps the library's volatility ratio computation as a level-type indicator with a single output
' line, feeding it high, low and close and one volatility period count (default 20). Plot draws
' and auto-scales that line across all bars. GetEntryFilterData returns it once as a shared array
' for long and short filtering. ValidParameters requires at least two periods.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CVolatilityRatio
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volatility Ratio", "VOR", "The bar's true range against the true range of the volatility periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(1, New String() {"Volatility Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"Volatility Ratio"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sBuf As String = String.Empty

        Dim afIndicator() As Single

        Try

            With oDP

                ' The period is rounded with CInt, so 20.5 becomes 20 and 21.5 becomes 22; a False
                ' result skips plotting.
                If oIndicators.indVolatilityRatio(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), CInt(Me.mafParamValue(0)), afIndicator) = True Then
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

            ' The unrounded value is tested: 2 passes, while 1.6 fails even though it would round
            ' to 2 for the computation.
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

                GetEntryFilterData = oIndicators.indVolatilityRatio(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), CInt(Me.mafParamValue(0)), afLongIndicator)
                ' The flag is set before the result is checked, so the caller sees False even when
                ' the computation fails; only the array sharing depends on success.
                bSeperateArrays = False
                If GetEntryFilterData = True Then
                    afShortIndicator = afLongIndicator
                End If

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Function

End Class
