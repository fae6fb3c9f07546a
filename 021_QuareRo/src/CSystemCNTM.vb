' Detects the rising and falling Three Methods pattern over five bars and adds a long or short
' signal on the fifth. CreateSignals works on a caller-given range, and CreatePlot on the full
' series. Both call the shared RunSignals, which keeps no state between calls and reads the price
' arrays from the data object each time. For each bar, CandleMeasurements returns signed bodies
' for the current bar and the four before it. The oldest of these, held in fFirstDay, is the long
' opening candle.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class CSystemCNTM
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Three Methods Candle Pattern", "CNTM", "Long on rising three methods, short on falling three methods.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim strError As String = String.Empty
            ' The Catch filter decides whether an error is logged here with strError appended, or
            ' passed on to the caller.
            Try
                AdvisorText = "a Three Methods Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim strError As String = String.Empty
        Try
            ' Must equal the offset of the loop start in RunSignals, since a full pattern needs
            ' four earlier bars behind the bar being tested.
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
            ' Rescans from record 0 through NumRec - 1, so the signals cover the whole series
            ' rather than one range.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try
    End Sub
    'Here are the rules for the Three Methods Candle Pattern:
    '(for bullish version)
    '1)Long white candle(indicating an uptrend)
    '2)a series of three small down sloping black candles, each less than half
    '  the size of the first candle, followed by
    '3)A white candle which closes above the Open of the previous candle
    '(the bearish version is the mirror image)
    Private Shared Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase)
        Dim afClose(), afOpen(), afHigh(), afLow() As Single
        Dim lRec As Integer
        Dim fRealBody0 As Single
        Dim fRealBody1 As Single
        Dim fRealBody2 As Single
        Dim fRealBody3 As Single
        ' Takes the fifth body output of CandleMeasurements, the slot that sibling pattern classes
        ' name fRealBody4. It holds the body of the bar four back from lRec, which opens the
        ' pattern.
        Dim fFirstDay As Single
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

        ' For lStartRec 10 the first bar tested is 14, and its pattern reaches back to bar 10.
        For lRec = lStartRec + 4 To lEndRec
            Call CandleMeasurements(afOpen, afClose, afHigh, afLow, fRealBody0, fRealBody1, _
                                     fRealBody2, fRealBody3, fFirstDay, fupperWick0, fupperWick1, fupperWick2, _
                                             flowerWick0, flowerWick1, flowerWick2, lRec)
            ' Bullish case: white first day, three black bodies each under half its size, a lower
            ' close at lRec - 1 than at lRec - 3, and a white bar closing above the Open of lRec -
            ' 1. Example: a first-day body of 2.0, small bodies -0.5, -0.6 and -0.4 (all under
            ' 1.0), closes of 11.8 at lRec - 3 and 11.0 at lRec - 1, lRec - 1 opening at 11.4, and
            ' a current close of 11.6. All tests pass, so a long is added. The final close need
            ' not exceed the first day's close.
            If fRealBody0 > 0 AndAlso fRealBody1 < 0 AndAlso fRealBody2 < 0 AndAlso _
                    fRealBody3 < 0 AndAlso fFirstDay > 0 AndAlso _
                    Math.Abs(fRealBody3) < fFirstDay / 2 AndAlso _
                    Math.Abs(fRealBody2) < fFirstDay / 2 AndAlso _
                    Math.Abs(fRealBody1) < fFirstDay / 2 AndAlso _
                    afClose(lRec - 1) < afClose(lRec - 3) AndAlso _
                    afClose(lRec) > afOpen(lRec - 1) Then
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            ElseIf fRealBody0 < 0 AndAlso fRealBody1 > 0 AndAlso fRealBody2 > 0 AndAlso _
                    fRealBody3 > 0 AndAlso fFirstDay < 0 AndAlso _
                    fRealBody3 < Math.Abs(fFirstDay) / 2 AndAlso _
                    fRealBody2 < Math.Abs(fFirstDay) / 2 AndAlso _
                    fRealBody1 < Math.Abs(fFirstDay) / 2 AndAlso _
                    afClose(lRec - 1) > afClose(lRec - 3) AndAlso _
                    afClose(lRec) < afOpen(lRec - 1) Then
                ' Mirror case: here fFirstDay is negative, so its absolute value sets the
                ' half-size limit. The three small bodies are positive, so they are compared
                ' directly without Math.Abs.
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If

        Next lRec
    End Sub
End Class
