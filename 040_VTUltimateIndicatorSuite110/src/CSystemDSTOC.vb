' Turns the double stochastic into long and short signals when its smoothed line crosses fixed
' levels, and can also plot it. CreateSignals and CreatePlot both delegate to RunSignals.
' CreateSignals works over a requested record range without plotting, and CreatePlot works over
' the whole series with plotting on. RunSignals builds its own CIndicatorDoubleStochastic from
' this system's first two parameters and passes the indicator's long series to
' GenerateSignalsSTOC, which adds the signals to oSignals. Parameters 2 and 3 are the long and
' short levels.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemDSTOC
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Double Stochastic System", "DSTOC", "Long when the double stochastic falls to the long level, short when it rises to the short level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Defaults are a 14-bar range, a 3-bar EMA, a long level of 20 and a short level of 80.
        InitializeParameters(4, New String() {"Range Periods", "EMA Periods", "Long Level", "Short Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 3, 20, 80})
        InitializeDisplaySettings(2, New String() {"Double Stochastic", "Trigger"})
    End Sub

    Public Const FLT_FLOOR As Single = -3.4028235E+38F

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sCallStack As String = String.Empty

        Try
            Dim n As Integer


            ' Example: a maximum range of 14 and a maximum EMA of 3 give a warm-up of 17 bars.
            n = CInt(afMaxParm(0)) + CInt(afMaxParm(1))

            WarmupPeriod = n

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)

        Dim sCallStack As String = String.Empty

        Try
            ' oPlot is passed as Nothing, and bPlot = False keeps RunSignals from using it.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim sCallStack As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)


        Dim o1 As CIndicatorDoubleStochastic

        Dim afEntryLevels(2) As Single
        Dim afEntry() As Single
        Dim afExit() As Single
        Dim sLabels(2) As String
        Dim afLowBand() As Single
        Dim afHighBand() As Single
        Dim fLeveltoT As Single
        Dim fLeveltoSh As Single
        Dim lRecord As Integer
        Dim lCount As Integer
        Dim bSeperateArrays As Boolean

        o1 = New CIndicatorDoubleStochastic

        ' CInt rounds any fractional parameter to a whole number before it reaches the indicator.
        o1.ParameterValue(0) = CInt(mafParamValue(0))
        o1.ParameterValue(1) = CInt(mafParamValue(1))

        lCount = lEndRec - lStartRec + 1

        fLeveltoT = mafParamValue(2)
        fLeveltoSh = mafParamValue(3)

        ' RunSignals exits without signals in any of these cases: the range is empty, either
        ' period is not positive, the range holds fewer bars than the range plus EMA periods, or
        ' the range period is shorter than the EMA period.
        If lCount <= 0 Then Exit Sub
        If CInt(mafParamValue(0)) <= 0 Then Exit Sub
        If CInt(mafParamValue(1)) <= 0 Then Exit Sub
        If lCount < CInt(mafParamValue(0)) + CInt(mafParamValue(1)) Or CInt(mafParamValue(0)) < CInt(mafParamValue(1)) Then Exit Sub

        ' afEntry comes back as the doubly smoothed line and afExit as the trigger line, and both
        ' cover the whole series, not just lStartRec to lEndRec.
        If Not o1.GetEntryFilterData(oDP, oIndicators, afEntry, afExit, bSeperateArrays) Then Exit Sub

        ' Only the doubly smoothed line is tested for level crossings.
        GenerateSignalsSTOC(fLeveltoT, fLeveltoSh, CInt(mafParamValue(0)), afEntry, oSignals, lStartRec, lEndRec)

        If bPlot Then

            ' The bands are indexed by absolute record number, so they are sized up to lEndRec.
            ' The low band stays 0 everywhere, and the high band is 100 only inside the range.
            ReDim afLowBand(lEndRec)
            ReDim afHighBand(lEndRec)

            For lRecord = lStartRec To lEndRec
                afHighBand(lRecord) = 100
            Next lRecord

            ' Only the two signal levels are drawn as scale marks, which is why the count below is
            ' 2; a level of 20 gets the label "20".
            afEntryLevels(0) = fLeveltoT
            sLabels(0) = Format(fLeveltoT, "0")
            afEntryLevels(1) = fLeveltoSh
            sLabels(1) = Format(fLeveltoSh, "0")

            oPlot.PlotFullScaleCustom(2, afEntryLevels, sLabels, afLowBand, afHighBand, True, oPlot.Palette(enuPCDPalette.enuPalScale))

            oPlot.PlotFullIndicator(lStartRec, lEndRec, afEntry, manLineColor(0), manLineStyle(0), manLineWidth(0), afLowBand, afHighBand)
            oPlot.PlotFullIndicator(lStartRec, lEndRec, afExit, manLineColor(1), manLineStyle(1), manLineWidth(1), afLowBand, afHighBand)

            oPlot.PlotFullSignals(oSignals, afLowBand, afHighBand)

        End If

    End Sub

    Private Sub GenerateSignalsSTOC(ByVal fLevel1 As Single, ByVal flevel2 As Single, ByVal lKPeriods As Integer, ByRef afData() As Single, ByVal oSignals As CSignalsBase, ByVal lStartRec As Integer, ByVal lEndRec As Integer)

        Dim lRecord As Integer

        ' The loop starts no earlier than index 1 so that afData(lRecord - 1) exists, and it skips
        ' the first range window after lStartRec. Example: lStartRec 0 with 14 periods starts at
        ' 13.
        For lRecord = Math.Max(1, lStartRec + lKPeriods - 1) To lEndRec

            ' A long signal fires only on the bar that reaches the long level from above: 25 then
            ' 18 with a level of 20 signals, but 18 then 15 does not. The ElseIf keeps it to at
            ' most one signal per bar.
            If afData(lRecord) <= fLevel1 AndAlso afData(lRecord - 1) > fLevel1 Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lRecord, fLevel1, enuPCDChartZone.enuChartZoneSystemPlot)
            ElseIf afData(lRecord) >= flevel2 AndAlso afData(lRecord - 1) < flevel2 Then
                ' A short signal mirrors the long one: 75 then 82 with a level of 80 adds a short
                ' signal on that bar, placed at the level value.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lRecord, flevel2, enuPCDChartZone.enuChartZoneSystemPlot)
            End If

        Next lRecord

    End Sub

End Class
