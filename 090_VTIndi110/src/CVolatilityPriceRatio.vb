' Wraps the library's volatility price ratio computation as a level-type indicator over high, low
' and close. It takes a volatility period count (default 20) and a smoothing period count (default
' 10). Plot draws the single output line across all bars and auto-scales it, and
' GetEntryFilterData returns the same series for both long and short use. Both overrides pass the
' two parameters through CInt in the same order, index 0 then index 1, while ValidParameters
' checks them unrounded.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CVolatilityPriceRatio
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volatility Price Ratio", "VPR", "The ratio of volatility to price, smoothed.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(2, New String() {"Volatility Periods", "Indicator Smoothing"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {20, 10})
        InitializeDisplaySettings(1, New String() {"Volatility Price Ratio"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sBuf As String = String.Empty

        Dim afIndicator() As Single

        Try

            With oDP

                ' Nothing is drawn if the computation returns False; the parenthesized arrays are
                ' passed as values, so PlotFullIndicator cannot replace afIndicator itself.
                If oIndicators.indVolatilityPriceRatio(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), CInt(Me.mafParamValue(0)), CInt(Me.mafParamValue(1)), afIndicator) = True Then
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

            ' Both parameters need at least 2. Example: 20 and 10 pass; 20 and 1.9 fail on
            ' smoothing even though CInt would round 1.9 to 2. Exit Function leaves the result
            ' False.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Volatility Periods cannot be less than two (2)." : Exit Function
            End If
            If mafParamValue(1) < 2 Then
                sErrorDescription = "Smoothing Periods cannot be less than two (2)." : Exit Function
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

                ' If the call throws, the function name keeps its default False, and the exception
                ' filter below decides whether the exception is logged here or propagates.
                GetEntryFilterData = oIndicators.indVolatilityPriceRatio(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), CInt(Me.mafParamValue(0)), CInt(Me.mafParamValue(1)), afLongIndicator)
                If GetEntryFilterData = True Then
                    ' Assigning the array shares one instance between both outputs, consistent
                    ' with the False flag set next.
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Function

End Class
