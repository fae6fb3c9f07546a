Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' Posts a buy on a piercing line and a sell on a dark cloud. Both are judged on the current bar
''' and the bar before it, and at most one signal is posted per bar.
''' </summary>
Public Class CSystemCNPL
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Piercing Line/Dark Cloud Candle Pattern", "CNPL", "Long on a piercing line, short on a dark cloud cover.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim strError As String = String.Empty
            Try
                AdvisorText = "a Piercing Line/Dark Cloud Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim strError As String = String.Empty
        Try
            ' This must match the +4 start offset in RunSignals, so change the two together.
            WarmupPeriod = 4
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim strError As String = String.Empty
        ' Only exceptions that the filter accepts are caught and logged; any other goes on to the
        ' caller. The filter runs before the stack unwinds, and that is why GetExceptionPointers
        ' can still describe the fault there.
        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim strError As String = String.Empty
        Try
            ' NumRec - 1 is the last index. With no records this is -1, and RunSignals returns at
            ' once.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    'the logic behind the Piercing Line/Dark Cloud Candle Pattern is as follows:
    'For the Piercing Line Candle Pattern (bullish)
    '1)the first day is a dark candle
    '2)the second day is a white candle that opens below the Low of the first day
    '3)it closes above the middle of the first day's real body but below its Open
    '4)its upper wick is small compared to its real body

    'For the Dark Cloud Candle Pattern (bearish)
    '1)the first day is a white candle
    '2)the second day is a dark candle that opens above the High of the first day
    '3)it closes below the middle of the first day's real body but above its Open
    '4)its lower wick is small compared to its real body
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


        ' An empty or reversed range returns before any price array is fetched.
        If lEndRec < lStartRec Then Exit Sub
        afClose = oDP.ArrClose
        afOpen = oDP.ArrOpen
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow

        'It starts examining the price patterns from the 5th bar going forward,
        'therefore the warm up period=4
        For lRec = lStartRec + 4 To lEndRec
            ' Starting at lStartRec + 4 posts nothing on the first four bars of the range, and
            ' with fewer than five bars the loop does not run. The tests read the values passed in
            ' this call, so it must stay ahead of them.
            Call CandleMeasurements(afOpen, afClose, afHigh, afLow, fRealBody0, fRealBody1, _
                                       fRealBody2, fRealBody3, fRealBody4, fupperWick0, fupperWick1, fupperWick2, _
                                       flowerWick0, flowerWick1, flowerWick2, lRec)

            'Check for a Piercing Line Bullish Candle Pattern
            'fRealBody1 < 0 checks that the first candle is dark
            'fRealBody0 > 0 checks that the second candle is white
            If fRealBody1 < 0 AndAlso fRealBody0 > 0 AndAlso afOpen(lRec) < afLow(lRec - 1) AndAlso _
                    afClose(lRec) > afOpen(lRec - 1) + fRealBody1 / 2 AndAlso afClose(lRec) < afOpen(lRec - 1) AndAlso _
                    fupperWick0 < 0.3 * Math.Abs(fRealBody0) Then
                ' afOpen(lRec - 1) + fRealBody1 / 2 is used as the midpoint of the prior body.
                ' With an open of 10 and fRealBody1 of -2 that midpoint is 9, so the close must
                ' fall strictly between 9 and 10. The upper wick must also be under 30% of the
                ' current body.
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            'Check for a Dark Cloud Cover Bearish Candle Pattern
            'fRealBody1 > 0 checks that the first candle is white
            'fRealBody0 < 0 checks that the second candle is dark
            ElseIf fRealBody1 > 0 AndAlso fRealBody0 < 0 AndAlso afOpen(lRec) > afHigh(lRec - 1) AndAlso _
                    afClose(lRec) < afOpen(lRec - 1) + fRealBody1 / 2 AndAlso afClose(lRec) > afOpen(lRec - 1) AndAlso _
                    flowerWick0 < 0.3 * Math.Abs(fRealBody0) Then
                ' This is the mirror case. With an open of 10 and fRealBody1 of 2 the midpoint is
                ' 11, so the close must fall strictly between 10 and 11. The lower wick must be
                ' under 30% of the body.
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If
        Next lRec
    End Sub
End Class
