' Combines three QuareRo component systems (two CSystemRSIC and one CSystemTXMP) with a 5-bar
' Donchian channel rule, all adding signals to one collection. The components run first, then the
' channel rule appends its own longs and shorts, and on the plot path every collected signal is
' marked at its bar's close. CreateSignals covers the caller's range and CreatePlot covers all
' records, both through RunSignals. Exceptions that the native filter accepts are logged, not
' rethrown.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports QuareRo

Public Class CSystemRTX3C
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("RTX-3 C", "RTX3C", "Two RSI crossover systems and a trix-momentum peak system, with a long when the low returns into a 5-bar Donchian channel after touching its bottom and a short when the high returns after touching its top.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub

    ''' <summary>
    ''' Returns a fixed 9 whatever afMaxParm holds.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim NativeCodeErrorText As String = String.Empty

        Try
            WarmupPeriod = 9
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)

        Dim NativeCodeErrorText As String = String.Empty

        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim NativeCodeErrorText As String = String.Empty

        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)

        Dim fPrice As Single
        Dim lRecordNumber As Integer
        Dim i As Integer

        Dim oSRSIX As New QuareRo.CSystemRSIC 'enterer
        Dim oSRSIC As New QuareRo.CSystemRSIC 'confirmer
        Dim oSTXMP As New QuareRo.CSystemTXMP

        Dim oSignalsEx As ZenveLor.CSignalsExBase

        ' An empty or reversed range returns before any component or channel work.
        If lEndRec < lStartRec Then Exit Sub

        'extract the params:
        oSRSIX.ParameterValue(0) = 9
        oSRSIX.ParameterValue(1) = 25
        oSRSIX.ParameterValue(2) = 75

        oSRSIC.ParameterValue(0) = 4
        oSRSIC.ParameterValue(1) = 5
        oSRSIC.ParameterValue(2) = 95

        oSTXMP.ParameterValue(0) = 11

        ' All three components write to the same oSignals before the channel rule adds anything.
        Call oSRSIX.CreateSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators)
        Call oSRSIC.CreateSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators)
        Call oSTXMP.CreateSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators)

        Dim iBack As Integer = 5
        ' Despite its name, this value only divides the channel width, so 10 places each threshold
        ' a tenth of the width inside its band.
        Dim fATRMultiplier As Single = 10
        Dim bOK As Boolean
        Dim afDCTop() As Single
        Dim afDCBottom() As Single
        Dim fBuyPrice As Single
        Dim fSellPrice As Single
        Dim fDCWidth As Single
        Dim lRec As Integer
        Dim afClose() As Single
        Dim afLow() As Single
        Dim afHigh() As Single

        ' The channel is computed over the range with a 5-bar lookback. If it fails, the channel
        ' rule is skipped, but the component signals are still plotted below.
        bOK = oIndicators.indDonchianChannels(lStartRec, lEndRec - lStartRec + 1, oDP.ArrHigh, oDP.ArrLow, iBack, 0, afDCTop, afDCBottom)
        If bOK Then

            afClose = oDP.ArrClose()
            afLow = oDP.ArrLow()
            afHigh = oDP.ArrHigh()

            ' Starting at 1 or later keeps lRec - 1 a valid index, so record 0 is never tested by
            ' this rule.
            For lRec = Math.Max(lStartRec, 1) To lEndRec

                fDCWidth = afDCTop(lRec) - afDCBottom(lRec)
                ' With a top of 110 and a bottom of 100, the width is 10, the buy price is 101 and
                ' the sell price is 109.
                fBuyPrice = afDCBottom(lRec) + (fDCWidth / fATRMultiplier)
                fSellPrice = afDCTop(lRec) - (fDCWidth / fATRMultiplier)

                ' A long needs the previous low at or below the previous bottom, the current low
                ' back above the current bottom, and the close above the buy price. Because of the
                ' ElseIf, a bar gets at most one channel signal, and the long is checked first.
                If (afLow(lRec - 1) <= afDCBottom(lRec - 1)) And (afLow(lRec) > afDCBottom(lRec)) And (afClose(lRec) > fBuyPrice) Then

                    Call oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)

                ElseIf (afHigh(lRec - 1) >= afDCTop(lRec - 1)) And (afHigh(lRec) < afDCTop(lRec)) And (afClose(lRec) < fSellPrice) Then

                    Call oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)

                End If

            Next lRec

        End If

        ' Same cast and marking pass as in the other systems: every signal in the collection, from
        ' whatever source, is drawn at its record's close in the price zone.
        If bPlot Then
            oSignalsEx = oSignals

            For i = 0 To oSignalsEx.NumberOfSignals - 1
                lRecordNumber = oSignalsEx.ArrRecordNumbers(i)
                fPrice = oDP.Close(lRecordNumber)
                Call oSignalsEx.AddSignalToPlot(oSignalsEx.ArrSignals(i), lRecordNumber, fPrice, enuPCDChartZone.enuChartZonePricePlot)
            Next i

        End If

    End Sub

End Class
