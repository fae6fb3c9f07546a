' Puts long and short signals on the bar where a support/resistance pattern ends, keeping only
' patterns that span more than five records and pass two RT filter series. CreatePlot runs
' CreateSignals over every record. CreateSignals finds patterns with a preset
' CPatternSupportResistance, then gets the filter arrays through GetRTFilters. It writes the
' patterns that pass into the caller's oSignals.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemRTBreakaway
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("RT Breakaway", "RTBreakaway", "Trades the breakout of a support or resistance line that spans more than five bars, when the 12-bar range over the average bar range stayed under the maximum and no opening gap of two ATRs came in the last 12 bars.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Parameter 0 defaults to 4. A pattern is kept only when the SDCIB value on the bar before
        ' its end is strictly below it.
        InitializeParameters(0, "Maximum Range/Volatility", enuParamType.enuParamTypeFloat, 4)
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim strNativeStack As String = String.Empty
        Try
            Return 14

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
        ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase)
        Dim strNativeStack As String = String.Empty
        Try

            Dim lRecordIndex As Integer, lEndIndex As Integer
            Dim oPattern As CPatternSupportResistance = New CPatternSupportResistance()
            Dim afBolFilter() As Single, afSDCIBFilter() As Single
            Dim aPatterns() As CPatternBase.TypePatternResult = Nothing

            ' These pattern settings are fixed. This system's own parameter does not reach them,
            ' and index 8 is never set.
            oPattern.ParameterValue(0) = 7
            oPattern.ParameterValue(1) = 0
            oPattern.ParameterValue(2) = 0.5
            oPattern.ParameterValue(3) = 6
            oPattern.ParameterValue(4) = 78
            oPattern.ParameterValue(5) = 6
            oPattern.ParameterValue(6) = -1
            oPattern.ParameterValue(7) = 0
            oPattern.ParameterValue(9) = -1

            '' Find <all> patterns
            aPatterns = oPattern.FindPatterns(oDP, oIndicators, aPatterns, lStartRec, lEndRec)

            ' With no patterns there is nothing to filter, so the filter series are never
            ' requested.
            If aPatterns Is Nothing = True OrElse aPatterns.Length <= 0 Then Exit Sub

            ' Get filters
            If GetRTFilters(lEndRec, oDP, oIndicators, afBolFilter, afSDCIBFilter) = False Then Exit Sub

            For lRecordIndex = 0 To aPatterns.Length - 1
                lEndIndex = oDP.FindRecordByDate(aPatterns(lRecordIndex).dEndDate)

                ' A negative index from FindRecordByDate means the pattern is skipped.
                If lEndIndex >= 0 Then
                    ' Span is the end index minus the start index: start 10 and end 16 give 6 and
                    ' pass, while end 15 gives 5 and fails. BolVol must be exactly 0 on the end
                    ' bar, but SDCIB is read one bar earlier.
                    If (lEndIndex - oDP.FindRecordByDate(aPatterns(lRecordIndex).dStartDate)) > 5 AndAlso (afSDCIBFilter(lEndIndex - 1) < ParameterValue(0) And _
                        afBolFilter(lEndIndex) = 0) Then

                        ' The signal is placed at the end bar's close. A direction that is neither
                        ' long nor short adds nothing.
                        If aPatterns(lRecordIndex).nDirection = CPatternBase.enuSignalSign.enuLong Then
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lEndIndex, oDP.Close(lEndIndex), enuPCDChartZone.enuChartZonePricePlot)

                        ElseIf aPatterns(lRecordIndex).nDirection = CPatternBase.enuSignalSign.enuShort Then
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lEndIndex, oDP.Close(lEndIndex), enuPCDChartZone.enuChartZonePricePlot)

                        End If
                    End If
                End If
            Next lRecordIndex

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim strNativeStack As String = String.Empty
        Try

            If oPlot Is Nothing = True Then Exit Sub

            ' oPlot is only checked for Nothing. Signals are rebuilt over the whole data range
            ' into oSignals.
            CreateSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

        End Try
    End Sub
End Class
