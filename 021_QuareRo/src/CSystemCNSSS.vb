Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' Posts a buy on a stick sandwich and a sell on side by side white lines, at most one signal per
''' bar.
''' </summary>
Public Class CSystemCNSSS
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Stick Sandwich/Side by Side White Lines Candle Pattern", "CNSSS", "Long on a stick sandwich, short on side by side white lines.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim strError As String = String.Empty
            Try
                AdvisorText = "a Stick Sandwich/Side by Side White Lines Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim strError As String = String.Empty
        Try
            ' The buy test reads afClose(lRec - 4), so the warm-up cannot be cut below 4 without
            ' moving that lookback.
            WarmupPeriod = 4
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim strError As String = String.Empty
        Try
            ' Only exceptions that the filter accepts are caught and logged; others go on to the
            ' caller.
            RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim strError As String = String.Empty
        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    'Logic for the Stick Sandwich Candle Pattern (bullish only pattern)
    '1)A black candle ( Close of Day one is less than Open of Day One ) after a lower close
    '2)A white candle ( Close of Day two is greater than Open of Day Two ) whose Low is
    '  above the Close of day one
    '3)A black third day that closes at same price as first day (approximately)

    'Logic for the Side by Side White Lines Candle Pattern (bearish version here)
    '1)The Close of day two should be lower than the Close of day one
    '2)Days two and three are white candles of similar size
    '3)The Close of day three should be approximately equal to the Close of day two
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


        ' An empty or reversed range returns before the arrays are fetched.
        If lEndRec < lStartRec Then Exit Sub
        afClose = oDP.ArrClose
        afOpen = oDP.ArrOpen
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow

        'get values for first signal:
        For lRec = lStartRec + 4 To lEndRec
            ' The loop starts at lStartRec + 4, which is exactly deep enough for afClose(lRec - 4)
            ' to stay inside the range.
            Call CandleMeasurements(afOpen, afClose, afHigh, afLow, fRealBody0, fRealBody1, _
                            fRealBody2, fRealBody3, fRealBody4, fupperWick0, fupperWick1, fupperWick2, _
                                   flowerWick0, flowerWick1, flowerWick2, lRec)

            If fRealBody0 < 0 AndAlso fRealBody1 > 0 AndAlso fRealBody2 < 0 AndAlso _
                    afClose(lRec - 3) < afClose(lRec - 4) AndAlso afLow(lRec - 1) > afClose(lRec - 2) AndAlso _
                    Math.Abs(afClose(lRec - 2) - afClose(lRec)) < CSng(IIf(Math.Abs(fRealBody2) > Math.Abs(fRealBody0), Math.Abs(fRealBody2), Math.Abs(fRealBody0))) / 8 Then
                ' The closes of the two black bars may differ by less than one eighth of the
                ' larger black body. Bodies of -2 and -1.6 allow a gap under 0.25. Requiring
                ' afLow(lRec - 1) above afClose(lRec - 2) puts the whole white bar above the first
                ' close.
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)

            ElseIf fRealBody0 > 0 AndAlso fRealBody1 > 0 AndAlso afClose(lRec - 2) > afClose(lRec - 1) AndAlso _
                    Math.Abs(afClose(lRec) - afClose(lRec - 1)) < CSng(IIf(fRealBody0 > fRealBody1, fRealBody0, fRealBody1)) / 5 AndAlso _
                    fRealBody0 < 2 * fRealBody1 AndAlso fRealBody1 < 2 * fRealBody0 Then
                ' The last two closes may differ by less than one fifth of the larger white body.
                ' Bodies of 1.0 and 1.5 allow under 0.3, and the size test also passes because 1.0
                ' < 3.0 and 1.5 < 2.0.
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If
        Next lRec

    End Sub
End Class
