' Produces long and short signals when a 9-period CCI, taken from the indicator library, changes
' sign between consecutive records. CreateSignals runs over the caller's range, and CreatePlot
' runs over every record and also marks each signal in chart zone 1. Both paths go through
' RunSignals. Exceptions that the native filter accepts are logged rather than rethrown.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemRTX3B
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("RTX-3 B", "RTX3B", "Long when the 9-period CCI crosses above zero, short when it crosses below.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub

    ''' <summary>
    ''' Returns a fixed 9, the CCI period used in RunSignals, and ignores afMaxParm.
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

        Dim lNumRec As Integer
        Dim lMaxLookBack As Integer
        Dim lFirstValidRec As Integer
        Dim afCCI() As Single
        Dim i As Integer

        ' One value serves as both the CCI period and the basis of the warm-up skip below.
        lMaxLookBack = 9

        lNumRec = lEndRec - lStartRec + 1

        ' Twice the period is skipped, so a start of 0 makes record 18 the first one trusted.
        lFirstValidRec = lStartRec + (2 * lMaxLookBack)

        ' The end must lie past the first valid record; with a start of 0 the end has to be at
        ' least 19, which gives the single pair (18, 19).
        If lFirstValidRec >= lEndRec Then Exit Sub

        ' afCCI is read below by absolute record number; if indCCI reports failure, no signals are
        ' added.
        If Not oIndicators.indCCI(lStartRec, lNumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, lMaxLookBack, afCCI) Then Exit Sub

        ' Clears everything from index 0 up to the record before lFirstValidRec, not just from
        ' lStartRec.
        For i = 0 To lFirstValidRec - 1
            afCCI(i) = 0
        Next i

        ' Starting one past the first valid record keeps i - 1 out of the cleared prefix. Both
        ' tests are strict, so a value of exactly 0 never counts as a cross: 12, then 0, then -3
        ' gives no signal.
        For i = lFirstValidRec + 1 To lEndRec
            If afCCI(i - 1) > 0 And afCCI(i) < 0 Then 'sell signal
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, i)
                ' Plot marks are offset from the CCI value, 20 above for shorts and 20 below for
                ' longs; a short at -3 is drawn at 17, and a long at 7 is drawn at -13.
                If bPlot Then Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afCCI(i) + 20, enuPCDChartZone.enuChartZonePlot1)
            ElseIf afCCI(i - 1) < 0 And afCCI(i) > 0 Then 'buy signal
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, i)
                If bPlot Then Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afCCI(i) - 20, enuPCDChartZone.enuChartZonePlot1)
            End If
        Next i

    End Sub

End Class
