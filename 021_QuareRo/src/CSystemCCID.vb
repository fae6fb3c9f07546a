' Computes the commodity channel index (CCI) and finds its zigzag peaks and valleys with a fixed
' 25% turn tolerance. It passes those turning points, the close and the CCI to GenericDivergence,
' which adds the divergence signals and draws them when plotting. CreateSignals runs over a
' caller-given range, and CreatePlot runs over every record. Both go through RunSignals, and only
' plotting draws the CCI pane with its two guide values and the signals.
Option Explicit On

Public Class CSystemCCID
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("CCI Divergence", "CCID", "Signals where the close and the commodity channel index diverge at the index's zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        ' The three parameters default to 20 CCI periods and 50 records each for the high and low
        ' divergence look-backs, which are passed to GenericDivergence unchanged.
        InitializeParameters(3, New String() {"CCI Periods", "High Divergence Periods", "Low Divergence Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {20, 50, 50})
        InitializeDisplaySettings(2, New String() {"CCI", "Divergence"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Const csPROC As String = "WarmupPeriod"
        Dim sNativeInfo As String = String.Empty

        Try

            ' The warmup is twice the CCI period, so the default 20 gives 40.
            WarmupPeriod = CInt(afMaxParm(0)) * 2

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Const csPROC As String = "CreateSignals"
        Dim sNativeInfo As String = String.Empty

        Try

            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Const csPROC As String = "CreatePlot"
        Dim sNativeInfo As String = String.Empty

        Try

            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afCCI() As Single
        Dim afGuid(0 To 2) As Single
        Dim anHiDiv() As Integer
        Dim anLoDiv() As Integer
        Dim aszSeries(0 To 2) As String

        ' An empty or reversed range returns before any parameter is read.
        If lEndRec < lStartRec Then
            Exit Sub
        End If

        Dim nCCIPeriods As Integer = mafParamValue(0)
        Dim nPeriodsHiDiv As Integer = mafParamValue(1)
        Dim nPeriodsLoDiv As Integer = mafParamValue(2)

        Dim nCount As Integer = lEndRec - lStartRec + 1
        ' The zigzag turn tolerance is fixed at 25 rather than taken from the parameters.
        Dim fTurnTolerancePerc As Single = 25

        ' At least nCCIPeriods records are needed, so a 20-period CCI on 15 records produces
        ' nothing.
        If nCount <= 0 Or nCount < nCCIPeriods Or nCCIPeriods < 1 Then
            Exit Sub
        End If

        If Not oIndicators.indCCI(lStartRec, nCount, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), nCCIPeriods, afCCI) Then
            Exit Sub
        End If

        ' The zigzag always runs from record 0 over lEndRec + 1 records, whatever lStartRec is.
        ' The CCI serves as both its high and low series, and the peak and valley records come
        ' back in anHiDiv and anLoDiv.
        If Not oIndicators.indZigZagOld(0, lEndRec + 1, afCCI, afCCI, fTurnTolerancePerc, anHiDiv, anLoDiv) Then
            Exit Sub
        End If

        ' The close is the price series and the CCI is the oscillator. Signals and divergence
        ' lines come from GenericDivergence, and it receives the plot flag and display settings.
        Call GenericDivergence(lStartRec, lEndRec, nPeriodsHiDiv, nPeriodsLoDiv, anHiDiv, anLoDiv, oDP.ArrClose(), afCCI, bPlot, afCCI, afCCI, manLineColor, manLineStyle, manLineWidth, 1, oDP, oSignals, oPlot)

        If bPlot Then
            ' The CCI pane starts at the offset GetStartIndex returns.
            Dim lStartIndex As Integer = GetStartIndex(afCCI)
            ' afGuid(0) takes indMin over the CCI from its start index on, and afGuid(1) takes
            ' indMax over the whole range. Both are drawn with empty labels.
            Dim fMax As Single = oIndicators.indMin(lStartRec + lStartIndex, nCount - lStartIndex, afCCI)
            Dim fMin As Single = oIndicators.indMax(lStartRec, nCount, afCCI)
            afGuid(0) = fMax
            aszSeries(0) = ""
            afGuid(1) = fMin
            aszSeries(1) = ""
            ' Two guide values are drawn on the pane, taken from afGuid and aszSeries.
            oPlot.PlotFullScaleCustom(2, afGuid, aszSeries, afCCI, afCCI, True, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))
            oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, afCCI, manLineColor(0), manLineStyle(0), manLineWidth(0), afCCI, afCCI)
            oPlot.PlotFullSignals(oSignals, afCCI, afCCI)

        End If
    End Sub
End Class
