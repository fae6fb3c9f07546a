' Generates gap-breakout signals. A record is marked short when its own open, or the open one or
' two records back, lies below the prior record's low by at least the minimum ATR multiple but by
' less than the maximum. The current close must also fall below that gapping record's open (when
' it is the current record) or its low (when it is earlier). Long is the mirror, with highs.
' CreateSignals and CreatePlot both pass the three parameter values to the shared RunSignals: the
' first covers a caller-given range without drawing, the second covers every record and then plots
' the signals.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Public Class CSystemGAPB
    Inherits ZenveLor.CSystemBase

    ''' <summary>
    ''' QuareRo's Gap Breakout holds the short name GAPB, and the loader registers systems by short
    ''' name: this one goes under the library's.
    ''' </summary>
    Public Sub New()
        ' The short name registered here is ARMGAPB, and the defaults give a 0.5 to 3 ATR gap
        ' range over 14 ATR periods; RunSignals receives them by index 0, 1 and 2 in that order.
        InitializeDescription("ARM Gap Breakout", "ARMGAPB", "Short when price opens a gap down of between the minimum and maximum ATR multiples and keeps falling, long on such a gap up.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassTrend)
        InitializeParameters(3, New String() {"Minimum Gap", "Maximum Gap", "ATR Periods"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {0.5F, 3, 14})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Uses element 2 of afMaxParm, the ATR Periods slot, converted with CInt, which rounds
            ' halves to even, so 14.5 gives 14 and 15.5 gives 16.
            WarmupPeriod = CInt(afMaxParm(2))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Only exceptions for which FilterNativeException returns True reach this log call,
            ' with sNativeInfo appended after the stack trace; others propagate, and on a caught
            ' one WarmupPeriod returns 0, the default of its result.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub CreateSignals( _
            ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer, _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty

        Try
            ' The ATR period is converted to Integer here, so a value of 13.6 reaches RunSignals
            ' as 14; no plot object is passed.
            RunSignals(lStartRec, lEndRec, oSignals, oDP, oIndicators, Nothing, False, _
                    MyBase.ParameterValue(0), MyBase.ParameterValue(1), CInt(MyBase.ParameterValue(2)))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot( _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Covers records 0 to NumRec - 1; with no records the end is -1, RunSignals returns at
            ' once and nothing is plotted.
            RunSignals(0, oDP.NumRec - 1, oSignals, oDP, oIndicators, oPlot, True, _
                    MyBase.ParameterValue(0), MyBase.ParameterValue(1), CInt(MyBase.ParameterValue(2)))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    '======================================================================
    '   Procedure builds the signals datastructure.
    '======================================================================
    Private Shared Sub RunSignals( _
            ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.IOTSystemPlot, _
            ByVal bPlot As Boolean, _
            ByVal fMinGap As Single, _
            ByVal fMaxGap As Single, _
            ByVal nPeriod As Integer)

        Dim nRec As Integer
        Dim fClose() As Single
        Dim fOpen() As Single
        Dim fHigh() As Single
        Dim fLow() As Single

        '   check for insufficient data:
        If nEndRec < nStartRec Then Exit Sub

        fClose = oDP.ArrClose                '...series of close values
        fOpen = oDP.ArrOpen
        fHigh = oDP.ArrHigh
        fLow = oDP.ArrLow

        ' Starting no lower than 3 keeps the lookback to nRec - 3 in bounds, so records 0 to 2
        ' never get a signal; if nEndRec is below 3 the loop body never runs, but the plot call
        ' still happens.
        For nRec = Math.Max(3, nStartRec) To nEndRec
            ' There are three alternatives, for a gap on record nRec, nRec - 1 or nRec - 2, all
            ' measured with the ATR of nRec. Comparing the two Boolean tests with < is true only
            ' when the minimum test is True and the maximum test is False, because Visual Basic
            ' orders True (-1) below False (0). Example: previous low 100, ATR 2 and gaps 0.5 and
            ' 3 give limits 99 and 94. An open of 97 passes, but an open of 93 passes both tests
            ' and is rejected; with the open at 97, the close must then be under 97.
            If (fOpen(nRec) <= fLow(nRec - 1) - fMinGap * oDP.ATREx(nRec, nPeriod) And _
                        fClose(nRec) < fOpen(nRec) And _
                        (fOpen(nRec) <= fLow(nRec - 1) - fMinGap * oDP.ATREx(nRec, nPeriod)) < _
                        (fOpen(nRec) <= fLow(nRec - 1) - fMaxGap * oDP.ATREx(nRec, nPeriod))) Or _
                    (fClose(nRec) < fLow(nRec - 1) And _
                        fOpen(nRec - 1) <= fLow(nRec - 2) - fMinGap * oDP.ATREx(nRec, nPeriod) And _
                        (fOpen(nRec - 1) <= fLow(nRec - 2) - fMinGap * oDP.ATREx(nRec, nPeriod)) < _
                        (fOpen(nRec - 1) <= fLow(nRec - 2) - fMaxGap * oDP.ATREx(nRec, nPeriod))) Or _
                    (fClose(nRec) < fLow(nRec - 2) And _
                        fOpen(nRec - 2) <= fLow(nRec - 3) - fMinGap * oDP.ATREx(nRec, nPeriod) And _
                        (fOpen(nRec - 2) <= fLow(nRec - 3) - fMinGap * oDP.ATREx(nRec, nPeriod)) < _
                        (fOpen(nRec - 2) <= fLow(nRec - 3) - fMaxGap * oDP.ATREx(nRec, nPeriod))) Then

                '   bearish signal:
                oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsShort, nRec)

            ElseIf (fOpen(nRec) >= fHigh(nRec - 1) + fMinGap * oDP.ATREx(nRec, nPeriod) And _
                                fClose(nRec) > fOpen(nRec) And _
                                (fOpen(nRec) >= fHigh(nRec - 1) + fMinGap * oDP.ATREx(nRec, nPeriod)) < _
                                (fOpen(nRec) >= fHigh(nRec - 1) + fMaxGap * oDP.ATREx(nRec, nPeriod))) Or _
                            (fClose(nRec) > fHigh(nRec - 1) And _
                                fOpen(nRec - 1) >= fHigh(nRec - 2) + fMinGap * oDP.ATREx(nRec, nPeriod) And _
                                (fOpen(nRec - 1) >= fHigh(nRec - 2) + fMinGap * oDP.ATREx(nRec, nPeriod)) < _
                                (fOpen(nRec - 1) >= fHigh(nRec - 2) + fMaxGap * oDP.ATREx(nRec, nPeriod))) Or _
                            (fClose(nRec) > fHigh(nRec - 2) And _
                                fOpen(nRec - 2) >= fHigh(nRec - 3) + fMinGap * oDP.ATREx(nRec, nPeriod) And _
                                (fOpen(nRec - 2) >= fHigh(nRec - 3) + fMinGap * oDP.ATREx(nRec, nPeriod)) < _
                                (fOpen(nRec - 2) >= fHigh(nRec - 3) + fMaxGap * oDP.ATREx(nRec, nPeriod))) Then

                '   bullish signal:
                oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, nRec)
            End If
        Next nRec

        ' Only the collected signals are drawn, with Nothing for both scale arrays; this method
        ' draws no indicator lines.
        If bPlot Then
            '   plot everything:
            oPlot.PlotFullSignals(oSignals, Nothing, Nothing)
        End If

    End Sub

End Class
