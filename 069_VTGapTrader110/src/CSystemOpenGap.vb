' Fades the day's opening gap on bars inside a window after each session's first bar.
' CreateSignals reads opens and closes and gets a per-bar after-open flag from
' modGapTraderUtils.AfterSessionOpen, with zero hours and the minute parameter. It then compares
' each bar's daily open with the previous daily close, both taken from the same module. Only bars
' whose flag is 0 receive signals, and CreatePlot draws nothing.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemOpenGap
    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Open Gap", "OPENGAP", "Fades the opening gap: short on a down bar of a gap-up day, long on an up bar of a gap-down day, within the minutes after the open.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' The single parameter is read as the minutes part of the window; CreateSignals fixes the
        ' hours at 0.
        InitializeParameters(0, "Minutes After Open", enuParamType.enuParamTypeInteger, 30)
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "WarmupPeriod"

        Dim sEF As String = String.Empty

        Try
            ' Returns 1 regardless of parameters; a caught exception makes it return 0.
            Return 1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals( _
                                    ByVal nStartRec As Integer, _
                                    ByVal nEndRec As Integer, _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase)

        Const sPROC As String = "CreateSignals"

        Dim sEF As String = String.Empty

        Try
            Dim adClose() As Single
            Dim adOpen() As Single
            Dim nCutoffTime As Integer
            Dim nR As Integer
            Dim afAfterSession() As Single

            adClose = oDP.ArrClose()
            adOpen = oDP.ArrOpen()
            ' CInt rounds the stored Single to the nearest whole minute.
            nCutoffTime = CInt(mafParamValue(0))

            'return values that tell us if there was a session break after the specified time
            afAfterSession = modGapTraderUtils.AfterSessionOpen(oDP, 0, nCutoffTime)

            'for each rec in dp, determine bar type and create signal
            For nR = Math.Max(nStartRec, 1) To nEndRec

                ' Starting at nStartRec, but never below 1, keeps nR at 1 or more, so
                ' PrevClose on daily data never reads record -1. A down bar on a gap-up day gives
                ' SignalKey2. And does not short-circuit, so DailyOpen and PrevClose run for every
                ' bar.
                Dim fPrevClose As Single = modGapTraderUtils.PrevClose(oDP, nR)
                ' Example: previous close 100, daily open 102, bar open 103, close 102.5, ten
                ' minutes after the day's first bar with a 30-minute window, gives a short. The
                ' long branch needs the reverse: an up bar with the daily open under the previous
                ' close. That branch has no positive-close test.
                If adClose(nR) < adOpen(nR) And modGapTraderUtils.DailyOpen(oDP, nR) > fPrevClose And fPrevClose > 0 And afAfterSession(nR) = 0 Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsShort, nR)
                ElseIf adClose(nR) > adOpen(nR) And modGapTraderUtils.DailyOpen(oDP, nR) < fPrevClose And afAfterSession(nR) = 0 Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsLong, nR)
                End If

            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try
    End Sub

    ''' <summary>
    ''' The Try block is empty, so this system adds nothing to the plot.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sPROC As String = "CreatePlot"

        Dim sEF As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try

    End Sub
End Class
