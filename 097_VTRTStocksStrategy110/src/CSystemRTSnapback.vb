' Filters crossover signals from a CSystemRSIC instance and passes on only those taken in the
' allowed range/volatility conditions. CreatePlot runs CreateSignals over every record.
' CreateSignals first collects the raw signals in a private collection, then gets the BolVol and
' SDCIB series through GetRTFilters. It copies each long or short signal that passes both tests
' into the caller's oSignals.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports QuareRo
Imports VelnoMex

Public Class CSystemRTSnapback
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("RT Snapback", "RTSnapback", "Takes the 9-period RSI crossover signals at levels 30 and 70 when the 12-bar range over the average bar range was above the minimum and no opening gap of two ATRs came in the last 12 bars.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Parameter 0 defaults to 6. A signal is kept only when the SDCIB value on the record
        ' before it is strictly above this value.
        InitializeParameters(0, "Minimum Range/Volatility", enuParamType.enuParamTypeFloat, 6)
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

            Dim lRecordIndex As Integer, lRecordNumber As Integer
            Dim oSystem As New CSystemRSIC()
            ' Raw signals go into this private collection rather than oSignals, so only filtered
            ' signals reach the caller.
            Dim oSigs As CSignalsExBase = New CSignals()
            Dim afBolFilter() As Single, afSDCIBFilter() As Single

            ' These settings for CSystemRSIC are fixed. This system's own parameter is not passed
            ' on.
            oSystem.ParameterValue(0) = 9
            oSystem.ParameterValue(1) = 30
            oSystem.ParameterValue(2) = 70

            oSystem.CreateSignals(lStartRec, lEndRec, oDP, oSigs, oIndicators)

            ' With no raw signals, the filter series are never requested.
            If oSigs.NumberOfSignals <= 0 Then Exit Sub

            ' Get filters
            If GetRTFilters(lEndRec, oDP, oIndicators, afBolFilter, afSDCIBFilter) = False Then Exit Sub

            For lRecordIndex = 0 To oSigs.NumberOfSignals - 1
                ' ArrRecordNumbers and ArrSignals are read at the same index, so they are treated
                ' as parallel lists.
                lRecordNumber = oSigs.ArrRecordNumbers(lRecordIndex)

                If lRecordNumber >= 0 Then
                    ' Worked case with the default of 6: SDCIB of 6.5 on record 41 and BolVol of 0
                    ' on record 42 keep a signal at 42. SDCIB of exactly 6 drops it.
                    If afSDCIBFilter(lRecordNumber - 1) > ParameterValue(0) And _
                        afBolFilter(lRecordNumber) = 0 Then

                        ' Only long and short signals are copied, each at the record's close on
                        ' the price plot.
                        If oSigs.ArrSignals(lRecordIndex) = enuSignals.enuSignalsLong Then
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lRecordNumber, oDP.Close(lRecordNumber), enuPCDChartZone.enuChartZonePricePlot)

                        ElseIf oSigs.ArrSignals(lRecordIndex) = enuSignals.enuSignalsShort Then
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lRecordNumber, oDP.Close(lRecordNumber), enuPCDChartZone.enuChartZonePricePlot)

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

            ' Signals are rebuilt from record 0 to the last record. oPlot is only checked for
            ' Nothing.
            CreateSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

        End Try
    End Sub
End Class
