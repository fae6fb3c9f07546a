' A candlestick pattern system: it signals long on a rising bar and short on a falling bar when
' the bar's body covers at least a set fraction of its high-low range and is larger than the
' moving average of absolute body sizes. CreateSignals scans the requested records without
' drawing. CreatePlot scans every record and then draws all signals. Both pass parameter 0 as the
' body fraction and parameter 1 as the averaging period to the shared RunSignals.
Imports System.Runtime.InteropServices

Imports ZenveLor

Public Class CSystemBLOK : Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Long Body", "BLOK", "Long on a rising bar whose body is at least the fraction of its range and larger than the average body, short on such a falling bar.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Defaults are a body fraction of 0.8 and a 14-bar average.
        InitializeParameters(2, New String() {"Body Fraction", "Average Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {0.8F, 14})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const THIS_PROC As String = "BLOK.WarmupPeriod"
        Dim sError As String = String.Empty

        Try
            ' The warmup is the largest averaging period, converted from Single to Integer.
            WarmupPeriod = afMaxParm(1)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Function


    '*------------------------------------------------------------------------------
    '* CSystemBLOK.CreateSignals [
    '*------------------------------------------------------------------------------
    Public Overrides Sub CreateSignals( _
        ByVal lStartRec As Integer, _
        ByVal lEndRec As Integer, _
        ByVal oDP As CNSDPBase, _
        ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase _
    )
        Const THIS_PROC As String = "CSystemBLOK.CreateSignals"
        Dim sError As String = String.Empty

        Try
            ' ParameterValue(1) is converted to Integer implicitly here, just as CInt does in
            ' CreatePlot.
            RunSignals(lStartRec, lEndRec, oSignals, oDP, oIndicators, Nothing, False, Me.ParameterValue(0), Me.ParameterValue(1))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CSystemBLOK.CreatePlot [
    '*------------------------------------------------------------------------------
    Public Overrides Sub CreatePlot( _
        ByVal oDP As CNSDPBase, _
        ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase, _
        ByVal oPlot As CSystemPlotBase _
    )
        Const THIS_PROC As String = "CSystemBLOK.CreatePlot"
        Dim sError As String = String.Empty

        Try
            ' Plotting always scans the full data set, from record 0 to NumRec - 1.
            RunSignals(0, oDP.NumRec - 1, oSignals, oDP, oIndicators, oPlot, True, Me.ParameterValue(0), CInt(Me.ParameterValue(1)))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CSystemBLOK.RunSignals [
    '*------------------------------------------------------------------------------
    Private Shared Sub RunSignals( _
        ByVal nStartRec As Integer, _
        ByVal nEndRec As Integer, _
        ByVal oSignals As CSignalsBase, _
        ByVal oDP As CNSDPBase, _
        ByVal oIndicators As CIndicatorLibBase, _
        ByVal oPlot As IOTSystemPlot, _
        ByVal bPlot As Boolean, _
        ByVal fBodySize As Single, _
        ByVal nPeriod As Integer _
    )
        ' A reversed range or a negative start produces no signals and no plot.
        If nEndRec < nStartRec Or nStartRec < 0 Then Exit Sub

        Dim afClose() As Single, afOpen() As Single, afHigh() As Single, afLow() As Single
        Dim afIndValue() As Single, afBodySize() As Single

        Dim lRec As Integer
        afClose = oDP.ArrClose
        afOpen = oDP.ArrOpen
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        ' The buffers span every record so that indices match record numbers. Records outside the
        ' scanned range stay 0.
        ReDim afIndValue(oDP.NumRec - 1)
        ReDim afBodySize(oDP.NumRec - 1)

        For lRec = nStartRec To nEndRec
            afIndValue(lRec) = (Math.Abs(CType(afClose(lRec) - afOpen(lRec), Single)))

            ' The average is recomputed on every pass, while afIndValue holds bodies only from
            ' nStartRec through lRec; later entries are still 0. When the call returns False, the
            ' bar gets no signal.
            If oIndicators.indSimpleMovAvg(nStartRec, _
                                           oDP.NumRec, _
                                           afIndValue, _
                                           nPeriod, _
                                           afBodySize) Then
                ' Worked example: open 10, close 12, high 12.2 and low 9.9 give a body of 2 and a
                ' range of 2.3. Since 2 >= 0.8*2.3 = 1.84, the bar signals long if its average
                ' body is below 2.
                If (afClose(lRec) - afOpen(lRec) >= fBodySize * (afHigh(lRec) - afLow(lRec))) And (afClose(lRec) - afOpen(lRec) > afBodySize(lRec)) Then
                    oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
                ElseIf (afOpen(lRec) - afClose(lRec) >= fBodySize * (afHigh(lRec) - afLow(lRec))) And _
                 (afOpen(lRec) - afClose(lRec) > afBodySize(lRec)) Then
                    oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
                End If
            End If
        Next lRec

        ' Signals are drawn only in plot mode, once the scan is complete.
        If bPlot Then oPlot.PlotFullSignals(oSignals, Nothing, Nothing)
    End Sub

End Class
