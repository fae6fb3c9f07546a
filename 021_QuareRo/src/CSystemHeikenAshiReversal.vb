' Scans a range of bars, counting up-closing and down-closing bars, and adds a long or short
' signal when a bar's body is larger than a multiple of Wilder's volatility after more than the
' configured number of bars that closed the other way. CreatePlot runs over every record and
' CreateSignals over a range the caller gives. Both read the three parameters and pass them, with
' the data, signal and indicator objects, to the shared RunSignals routine. WarmupPeriod reports
' the larger of the bar-count and volatility-period maxima.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CSystemHeikenAshiReversal : Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Heiken-Ashi Reversal", "HeikenAshiReversal", "Signals a bar whose body exceeds a multiple of Wilder's volatility after more than the given number of bars moving the other way.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' The parameter order matters: both callers pass index 0 to RunSignals as the bar count,
        ' index 1 as the body multiple and index 2 as the volatility period.
        InitializeParameters(3, New String() {"Bars", "Body Size", "Volatility Periods"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {3, 1.5F, 14})
        InitializeDisplaySettings(0)
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Try

            RunSignals(0, oDP.NumRec - 1, _
                        CInt(ParameterValue(0)), _
                        ParameterValue(1), _
                        CInt(ParameterValue(2)), _
                        oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' This Catch runs only when FilterNativeException returns True for the exception;
            ' otherwise the exception propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                        ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                        ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(nStartRec, nEndRec, _
                        CInt(ParameterValue(0)), _
                        ParameterValue(1), _
                        CInt(ParameterValue(2)), _
                        oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' Warmup is the larger of the maxima of parameters 0 and 2. After a logged exception the function
            ' returns 0.
            Return CInt(System.Math.Max(afMaxParam(0), afMaxParam(2)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '//////////////////////////////////////////////////////////////////////////
    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                    ByVal nBars As Integer, ByVal fSize As Single, ByVal nATRPeriods As Integer, _
                                    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        ' Neither counter resets when a bar moves the opposite way. Each returns to zero only on a
        ' large bar in the other direction, so it counts every such bar since then, not a
        ' consecutive run.
        Dim nRedBarCount As Integer = 0
        Dim nGreenBarCount As Integer = 0
        Dim afATR() As Single = Nothing
        Dim afClose() As Single = oDP.ArrClose()
        Dim afOpen() As Single = oDP.ArrOpen()
        Dim nIndex As Integer

        ' The volatility covers the same range as the scan; if the indicator call returns False,
        ' no signals are added.
        If oIndicators.indWildersVolatility(nStartRec, nEndRec - nStartRec + 1, _
                                                oDP.ArrHigh(), oDP.ArrLow(), _
                                                afClose, _
                                                nATRPeriods, _
                                                afATR) = True Then
            For nIndex = nStartRec To nEndRec
                ' A bar whose close equals its open increments neither counter. The current bar is
                ' counted before its own body is tested.
                If afClose(nIndex) > afOpen(nIndex) Then
                    nRedBarCount += 1
                ElseIf afOpen(nIndex) > afClose(nIndex) Then
                    nGreenBarCount += 1
                End If

                ' Worked case: nBars 3, fSize 1.5 and volatility 2 give a threshold of 3. After
                ' four down-closing bars nGreenBarCount is 4, so an up bar with a body of 3.5
                ' passes 4 > 3 and adds a long signal. With exactly three such bars no signal
                ' fires, because the test is strictly greater.
                If (afClose(nIndex) - afOpen(nIndex)) > (afATR(nIndex) * fSize) Then
                    If nGreenBarCount > nBars Then
                        oSignals.AddSignal(enuSignals.enuSignalsLong, nIndex)
                    End If
                    ' The count resets on every large up bar, whether or not a signal was added.
                    nGreenBarCount = 0
                ElseIf (afOpen(nIndex) - afClose(nIndex)) > (afATR(nIndex) * fSize) Then
                    If nRedBarCount > nBars Then
                        oSignals.AddSignal(enuSignals.enuSignalsShort, nIndex)
                    End If
                    ' Mirrors the up case: a large down bar always clears the up-bar count, after
                    ' the short test has used it.
                    nRedBarCount = 0
                End If
            Next nIndex
        End If
    End Sub

End Class
