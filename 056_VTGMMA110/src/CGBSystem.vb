' Turns two standardized gap series into long and short signals and, on request, draws them.
' CreateSignals and CreatePlot both route into RunSignals, which gets short- and long-term gap
' sums from CGMMADInd.indGMMADIndicator and turns each into a 25-record standard score with
' CGAMSOInd.indStandardScore. It then looks for the short-term score crossing back through the
' level while the long-term score lies inside its band.
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CGBSystem
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Guppy Standard Score", "GBSystem", "Long when the short-term gap score falls back through its level while the long-term score lies in its band above 0; short in mirror image.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Parameter 0 is the short-term level (default 1) and parameter 1 the long-term band
        ' (default 2); RunSignals reads them through mafParamValue by these indices.
        InitializeParameters(2, New String() {"Short-Term Level", "Long-Term Band"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {1, 2})
        InitializeDisplaySettings(2, New String() {"Short-Term Score", "Long-Term Score"})
    End Sub
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sHeader = "CGBSystem.WarmupPeriod" : Dim sNativeErrInfo As String = String.Empty
        Try

            ' Fixed at 87 to match the minimum record count and loop offset in RunSignals; the
            ' parameters are not consulted.
            Return 87

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Const sHeader = "CGBSystem.CreateSignals" : Dim sNativeErrInfo As String = String.Empty
        Try
            ' Turns the inclusive end record into a count, so records 100 to 199 give 100.
            RunSignals(lStartRec, lEndRec - lStartRec + 1, oDP, oSignals, oIndicators, Nothing, False)

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sHeader = "CGBSystem.CreatePlot" : Dim sNativeErrInfo As String = String.Empty
        Try
            RunSignals(0, oDP.NumRec, oDP, oSignals, oIndicators, oPlot, True)

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As IOTSignals, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        ' Too few records yields no signals and no plot.
        If lNumRec < 87 Then Exit Sub
        Dim afGMMAD() As Single, afGMMD() As Single, afGMMADzScore() As Single, afGMMDzScore() As Single
        ' Output order matters: afGMMD receives the short-term gaps and afGMMAD the long-term
        ' gaps. Any failing step leaves silently.
        If Not CGMMADInd.indGMMADIndicator(oIndicators, lStartRec, lNumRec, oDP.ArrClose, afGMMD, afGMMAD) Then Exit Sub
        If Not CGAMSOInd.indStandardScore(oIndicators, lStartRec, lNumRec, afGMMAD, 25, afGMMADzScore) Then Exit Sub
        If Not CGAMSOInd.indStandardScore(oIndicators, lStartRec, lNumRec, afGMMD, 25, afGMMDzScore) Then Exit Sub

        ' Starting 87 past lStartRec keeps I - 1 beyond the first 60 records, which the gap arrays
        ' leave at zero, plus the 25-record score window.
        For I As Integer = lStartRec + 87 To lStartRec + lNumRec - 1
            ' With level 1 and band 2, a long-term score of 0.8 with a non-negative raw gap, and a
            ' short-term score going from 1.3 to 0.9, adds a long signal at I.
            If afGMMADzScore(I) < mafParamValue(1) AndAlso afGMMADzScore(I) >= 0 AndAlso afGMMAD(I) >= 0 Then
                If afGMMDzScore(I - 1) >= mafParamValue(0) AndAlso afGMMDzScore(I) < mafParamValue(0) Then oSignals.AddSignal(enuSignals.enuSignalsLong, I)
            ElseIf afGMMADzScore(I) > -mafParamValue(1) AndAlso afGMMADzScore(I) <= 0 AndAlso afGMMAD(I) <= 0 Then
                If afGMMDzScore(I - 1) <= -mafParamValue(0) AndAlso afGMMDzScore(I) > -mafParamValue(0) Then oSignals.AddSignal(enuSignals.enuSignalsShort, I)
            End If
        Next I

        If bPlot Then
            Dim afLevels(4) As Single, asLevels(4) As String
            oPlot.PlotFullIndicator(lStartRec, lNumRec - 1, afGMMDzScore, manLineColor(0), manLineStyle(0), manLineWidth(0), afGMMDzScore, afGMMDzScore)
            oPlot.PlotFullIndicator(lStartRec, lNumRec - 1, afGMMADzScore, manLineColor(1), manLineStyle(1), manLineWidth(1), afGMMDzScore, afGMMDzScore)

            ' Labels drop the sign, so both sides of the mean read the same.
            afLevels(0) = 2 : afLevels(1) = 1 : afLevels(2) = 0 : afLevels(3) = -1 : afLevels(4) = -2
            asLevels(0) = "2 STD" : asLevels(1) = "1 STD" : asLevels(2) = "Mean" : asLevels(3) = "1 STD" : asLevels(4) = "2 STD"
            oPlot.PlotFullScaleCustom(5, afLevels, asLevels, afGMMDzScore, afGMMDzScore, False, oPlot.Palette(enuPCDPalette.enuPalScale))
        End If
    End Sub
End Class
