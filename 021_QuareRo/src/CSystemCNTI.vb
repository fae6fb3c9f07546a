Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' Posts a buy on Three Inside Up and a sell on Three Inside Down, at most one signal per bar.
''' </summary>
Public Class CSystemCNTI
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Three Inside Candle Pattern", "CNTI", "Long on three inside up, short on three inside down.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim strError As String = String.Empty
            Try
                AdvisorText = "a Three Inside Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim strError As String = String.Empty
        Try
            ' This must match the +4 start offset in RunSignals.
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
    'this is a Candlestick Pattern that is made up of 3 candles total
    'logic for Three Inside Up Pattern:
    '1)the first candle is black
    '2)the second candle is white and is contained inside the real body of the first candle
    '3)the third candle is white and closes above the Close of the second candle

    'Three Inside Down Pattern:
    '1)the first candle is white
    '2)the second candle is black and is contained inside the real body of the first candle
    '3)the third candle is black and closes below the Close of the second candle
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

        If lEndRec < lStartRec Then Exit Sub
        afClose = oDP.ArrClose
        afOpen = oDP.ArrOpen
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow

        ' Nothing is posted on the first four bars of the range, and with fewer than five bars the
        ' loop does not run.
        For lRec = lStartRec + 4 To lEndRec
            Call CandleMeasurements(afOpen, afClose, afHigh, afLow, fRealBody0, fRealBody1, _
                                     fRealBody2, fRealBody3, fRealBody4, fupperWick0, fupperWick1, fupperWick2, _
                                             flowerWick0, flowerWick1, flowerWick2, lRec)

            If fRealBody2 < 0 AndAlso fRealBody1 > 0 AndAlso fRealBody0 > 0 AndAlso _
                    afOpen(lRec - 2) > afClose(lRec - 1) AndAlso _
                    afClose(lRec - 2) < afOpen(lRec - 1) AndAlso _
                    afClose(lRec) > afClose(lRec - 1) Then
                ' On a black first bar the open is the top of the body and the close is the
                ' bottom, so these tests put the white second body strictly inside it. A first bar
                ' of 12 to 10 and a second bar of 10.5 to 11.5 passes, while touching either edge
                ' fails. The third close must then exceed 11.5.
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            ElseIf fRealBody2 > 0 AndAlso fRealBody1 < 0 AndAlso fRealBody0 < 0 AndAlso _
                    afOpen(lRec - 2) < afClose(lRec - 1) AndAlso _
                    afClose(lRec - 2) > afOpen(lRec - 1) AndAlso _
                    afClose(lRec) < afClose(lRec - 1) Then
                ' This is the mirror case. On a white first bar the open is the bottom of the
                ' body, so the black second body must sit strictly inside it, and the third close
                ' must fall below the second close.
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If
        Next lRec
    End Sub
End Class
