' Scans open, high, low and close arrays for the Tasuki continuation pattern and records a long or
' short signal at the bar that completes it. CreateSignals covers a caller-given record range, and
' CreatePlot covers the whole series; both hand off to the shared RunSignals. RunSignals calls
' CandleMeasurements once per bar to get signed real bodies for the current bar and earlier bars,
' then applies the rules. WarmupPeriod must stay in step with the loop start in RunSignals.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class CSystemCNTAS
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Tasuki Candle Pattern", "CNTAS", "Long on an upside tasuki gap, short on a downside tasuki gap.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim strError As String = String.Empty
            ' The Catch below runs only when FilterNativeException returns True. The error is then
            ' logged with strError appended and not rethrown; otherwise the exception passes to
            ' the caller.
            Try
                AdvisorText = "a Tasuki Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim strError As String = String.Empty
        Try
            ' Fixed at 4 to match the lStartRec + 4 loop start in RunSignals; changing one without
            ' the other would misreport how many bars pass before a signal can appear.
            WarmupPeriod = 4
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim strError As String = String.Empty
        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim strError As String = String.Empty
        Try
            ' Scans every record from 0 to NumRec - 1. With NumRec of 4, lEndRec is 3 and the loop
            ' from 4 never runs; with NumRec of 0, lEndRec is -1 and the guard in RunSignals exits
            ' at once.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    'This Candlestick Pattern signals that the price trend will continue
    'Logic for the Tasuki Candle Pattern:
    '1)for the Bullish pattern:
    '    A)A white candle
    '    B)A 2nd candle that is white and whose Low gaps above the High of the 1st candle
    '    C)a 3rd candle that is black that opens inside the real body of the 2nd candle
    '      and closes below the Low of the 2nd candle
    '2)the Bearish pattern is the mirror image of the Bullish one
    Private Shared Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase)
        Dim afClose(), afOpen(), afHigh(), afLow() As Single
        Dim lRec As Integer
        Dim fRealBody0 As Single
        Dim fRealBody1 As Single
        Dim fRealBody2 As Single
        Dim fRealBody3 As Single
        Dim fRealBody4 As Single
        Dim fupperWick0 As Single
        Dim fupperWick1 As Single
        Dim fupperWick2 As Single
        Dim flowerWick0 As Single
        Dim flowerWick1 As Single
        Dim flowerWick2 As Single


        ' Leaves an empty or reversed range before the price arrays are read.
        If lEndRec < lStartRec Then Exit Sub
        afClose = oDP.ArrClose
        afOpen = oDP.ArrOpen
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow

        ' Starts four bars in, so every index used, down to lRec - 4 inside CandleMeasurements,
        ' stays at or after lStartRec. For example, lStartRec 0 and lEndRec 9 examine bars 4
        ' through 9.
        For lRec = lStartRec + 4 To lEndRec
            Call CandleMeasurements(afOpen, afClose, afHigh, afLow, fRealBody0, fRealBody1, _
                                        fRealBody2, fRealBody3, fRealBody4, fupperWick0, fupperWick1, fupperWick2, _
                                               flowerWick0, flowerWick1, flowerWick2, lRec)

            ' Two white bars, with a gap between the High of lRec - 2 and the Low of lRec - 1.
            ' Then a black bar opens inside the prior white body and closes below that bar's Low.
            ' And evaluates every comparison, but on Booleans it gives the same result as AndAlso.
            ' Example: lRec - 2 has High 11.5, lRec - 1 has Open 12, Close 13 and Low 11.8, and
            ' lRec has Open 12.5 and Close 11.6. That gives 11.5 < 11.8, 12 < 12.5 < 13 and 11.6 <
            ' 11.8, so a long is added.
            If fRealBody2 > 0 And fRealBody1 > 0 And fRealBody0 < 0 And _
                    afHigh(lRec - 2) < afLow(lRec - 1) And _
                    afOpen(lRec) > afOpen(lRec - 1) And _
                    afOpen(lRec) < afClose(lRec - 1) And afClose(lRec) < afLow(lRec - 1) Then

                Call oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)

            ElseIf fRealBody2 < 0 And fRealBody1 < 0 And fRealBody0 > 0 And _
                    afLow(lRec - 2) > afHigh(lRec - 1) And _
                    afOpen(lRec) < afOpen(lRec - 1) And _
                    afOpen(lRec) > afClose(lRec - 1) And afClose(lRec) > afHigh(lRec - 1) Then

                ' Mirror case: two black bars gapping down. Then a white bar opens between the
                ' Close and Open of the prior black bar and closes above its High.
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If
        Next lRec
    End Sub
End Class
