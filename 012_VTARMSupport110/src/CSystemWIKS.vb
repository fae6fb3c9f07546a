' Judges each record on its own for a wick pattern. A record is long when its lower wick is at
' least Wick Factor times its body (or, when open equals close, times its upper wick) and its
' close lies within Body Factor of the range from its high. Short is the mirror, using the upper
' wick and the low. CreateSignals and CreatePlot both pass the two parameters to the shared
' RunSignals: the first covers a given range without drawing, the second covers all records and
' then plots the signals.
Imports System.Runtime.InteropServices

Public Class CSystemWIKS
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        ' Registers short name WIKS; the defaults 2 and 0.1 reach RunSignals as fWick and fBody.
        InitializeDescription("Wicks", "WIKS", "Long on a bar with a long lower wick closing near its high, short on a bar with a long upper wick closing near its low.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassPattern)
        InitializeParameters(2, New String() {"Wick Factor", "Body Factor"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypeFloat}, New Single() {2, 0.1F})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Zero because RunSignals reads only record nRec itself, never an earlier one.
            WarmupPeriod = 0
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Only exceptions for which FilterNativeException returns True are logged here;
            ' WarmupPeriod then returns its default of 0.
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
            RunSignals(lStartRec, lEndRec, _
                       oSignals, oDP, oIndicators, Nothing, False, _
                       MyBase.ParameterValue(0), MyBase.ParameterValue(1))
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
            ' Runs over records 0 to NumRec - 1; an empty series gives -1, which the first guard
            ' in RunSignals rejects.
            RunSignals(0, oDP.NumRec - 1, _
                       oSignals, oDP, oIndicators, _
                       oPlot, True, _
                       MyBase.ParameterValue(0), MyBase.ParameterValue(1))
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
            ByVal fWick As Single, _
            ByVal fBody As Single)

        Dim nRec As Integer
        Dim fClose() As Single
        Dim fOpen() As Single
        Dim fHigh() As Single
        Dim fLow() As Single

        '   check for insufficient data:
        If nStartRec < 0 Or nEndRec < 0 Then Exit Sub
        ' Negative bounds are rejected first, so indexing never goes below 0; an inverted range
        ' then exits too.
        If nEndRec < nStartRec Then Exit Sub

        '   fetch data points required:
        fClose = oDP.ArrClose                '...series of close values
        fOpen = oDP.ArrOpen
        fHigh = oDP.ArrHigh
        fLow = oDP.ArrLow

        '   sliding window analysis:

        For nRec = nStartRec To nEndRec
            '...bullish signals:
            If ((fClose(nRec) > fOpen(nRec)) And _
                    (fOpen(nRec) - fLow(nRec)) >= ((fClose(nRec) - fOpen(nRec)) * fWick) And _
                    (fHigh(nRec) - fClose(nRec)) <= ((fHigh(nRec) - fLow(nRec)) * fBody)) Or _
                ((fClose(nRec) < fOpen(nRec)) And _
                    (fClose(nRec) - fLow(nRec)) >= ((fOpen(nRec) - fClose(nRec)) * fWick) And _
                    (fHigh(nRec) - fClose(nRec)) <= ((fHigh(nRec) - fLow(nRec)) * fBody)) Or _
                ((fClose(nRec) = fOpen(nRec)) And (fClose(nRec) <> fHigh(nRec)) And _
                    (fClose(nRec) - fLow(nRec)) >= ((fHigh(nRec) - fClose(nRec)) * fWick) And _
                    (fHigh(nRec) - fClose(nRec)) <= ((fHigh(nRec) - fLow(nRec)) * fBody)) _
                    Then
                ' Example for an up bar: open 10, close 10.5, low 9 and high 10.55 give a lower
                ' wick of 1 against a body of 0.5 times 2, and 0.05 from close to high against 10%
                ' of the 1.55 range, so both tests pass. A doji whose close equals its high is
                ' excluded, so a bar with all four prices equal is never long.
                oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, nRec)
            ElseIf _
                ((fClose(nRec) < fOpen(nRec)) And _
                    (fHigh(nRec) - fOpen(nRec)) >= ((fOpen(nRec) - fClose(nRec)) * fWick) And _
                    (fClose(nRec) - fLow(nRec)) <= ((fHigh(nRec) - fLow(nRec)) * fBody)) Or _
                ((fClose(nRec) > fOpen(nRec)) And _
                    (fHigh(nRec) - fClose(nRec)) >= ((fClose(nRec) - fOpen(nRec)) * fWick) And _
                    (fClose(nRec) - fLow(nRec)) <= ((fHigh(nRec) - fLow(nRec)) * fBody)) Or _
                ((fClose(nRec) = fOpen(nRec)) And (fClose(nRec) <> fLow(nRec)) And _
                    (fHigh(nRec) - fClose(nRec)) >= ((fClose(nRec) - fLow(nRec)) * fWick) And _
                    (fClose(nRec) - fLow(nRec)) <= ((fHigh(nRec) - fLow(nRec)) * fBody)) _
                    Then
                ' Tested only when no long fired. Example: open 10, close 9.5, high 11 and low
                ' 9.45 give an upper wick of 1 against 0.5 times 2, and 0.05 from low to close
                ' against 10% of 1.55, so the bar is short. A doji closing at its low is excluded
                ' here.
                oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsShort, nRec)
            End If
        Next nRec

        ' Only the signals are drawn, with no scale arrays.
        If bPlot Then
            '   plot everything:
            oPlot.PlotFullSignals(oSignals, Nothing, Nothing)
        End If

    End Sub

End Class
