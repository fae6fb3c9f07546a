Option Strict On
Option Explicit On

Imports ZenveLor 'Ignore Namespace
Imports System.Runtime.InteropServices

'***************************************************
'CSystemDCC: This is a Donchian channel system
'			Buy: 
'				when the low moves back above the lower band and price closes
'				above the lower band plus the channel range divided by the factor
'			Sell:
'				when the high moves back below the middle band and price closes
'				below the middle band minus the channel range divided by the factor
' CHANGE LOG
'***************************************************
' 060915 - Created

Public Class CSystemDCC
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Donchian Channel Crossover", "DCC", "Long when the low lifts off the lower Donchian band and the close clears it by the channel range over the factor; short when the high drops below the middle band and the close is that far below it.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(2, New String() {"Periods", "Factor"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {20, 4})
        InitializeDisplaySettings(2, New String() {"Middle Band", "Lower Band"})
    End Sub

    '************************************************************
    ' CSystemDCC.indWarmupPeriod
    ' --------------------------------------------------
    ' 101113 - Created
    '
    '************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(mafParamValue(0), Integer)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '************************************************************
    ' CSystemDCC.CreateSignals   
    ' ************************************************************
    ' 101113 - Created
    
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
     ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Parameter 0 is the channel period, which CType rounds to the nearest integer.
            ' Parameter 1 is the divisor applied to the channel range.
            RunSignals(lStartRec, lEndRec, CType(mafParamValue(0), Integer), mafParamValue(1), _
                              oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '************************************************************
    ' CSystemDCC.CreatePlot
    ' --------------------------------------------------
    ' 101113 - Created
    '************************************************************
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The same scan as CreateSignals over the whole series, with bPlot True so the bands
            ' are also drawn.
            RunSignals(0, oDP.NumRec - 1, CType(mafParamValue(0), Integer), mafParamValue(1), _
                              oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '************************************************************
    ' CSystemDCC.RunSignals
    ' ************************************************************
    ' 101113 - Created
    '
    '************************************************************
    Private Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                            ByVal nDonchPeriods As Integer, ByVal fFactor As Single, _
                             ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                             ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As IOTSystemPlot, _
                             ByVal bPlot As Boolean)

        Dim fMiddleDonch() As Single
        Dim fLowerDonch() As Single
        Dim bReturn As Boolean
        Dim fAbove As Single
        Dim fBelow As Single
        Dim fDonchRange As Single
        Dim nRec As Integer

        If (nEndRec < nStartRec) Then Exit Sub
        ' Donchian channel signals
        ' load the price and indicator arrays into memory
        bReturn = oIndicators.indDonchianChannels(nStartRec, nEndRec - nStartRec + 1, oDP.ArrHigh(), oDP.ArrLow(), nDonchPeriods, 0, fMiddleDonch, fLowerDonch)
        ' If the channel cannot be built, no lines are drawn and no signals are added.
        If Not bReturn Then Exit Sub
        If bPlot = True Then
            ' Both lines begin nDonchPeriods bars after nStartRec, the same bar the signal loop
            ' starts from whenever that bar is at least 1.
            oPlot.PlotPriceIndicator((nStartRec + nDonchPeriods), nEndRec, (fMiddleDonch), manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator((nStartRec + nDonchPeriods), nEndRec, (fLowerDonch), manLineColor(1), manLineStyle(1), manLineWidth(1))
        End If
        Dim fClose() As Single = oDP.ArrClose()
        ' fDonchLow and fDonchHigh are the raw bar lows and highs; only fMiddleDonch and
        ' fLowerDonch are channel values.
        Dim fDonchLow() As Single = oDP.ArrLow()
        Dim fDonchHigh() As Single = oDP.ArrHigh()
        ' The lower bound of 1 keeps the nRec - 1 reads at index 0 or above.
        For nRec = Math.Max(nStartRec + nDonchPeriods, 1) To nEndRec
            ' Example: a middle band of 110 and a lower band of 100 with factor 4 give a range of
            ' 10, fAbove 102.5 and fBelow 107.5. A factor of 0 makes both thresholds infinite or
            ' NaN, so no comparison passes and no signal is added.
            fDonchRange = fMiddleDonch(nRec) - fLowerDonch(nRec)
            fAbove = fLowerDonch(nRec) + fDonchRange / fFactor
            fBelow = fMiddleDonch(nRec) - fDonchRange / fFactor
            ' If previous bar low was at or below lower band and signal bar low is above lower band and the close is above the factor of Donchian channel then buy
            If (fDonchLow(nRec - 1) <= fLowerDonch(nRec - 1)) And (fDonchLow(nRec) > fLowerDonch(nRec)) And fClose(nRec) > fAbove Then
                ' The low has just lifted off the lower band and the close clears fAbove. Because
                ' of ElseIf, the buy wins if both tests hold on one bar.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nRec, fLowerDonch(nRec), enuPCDChartZone.enuChartZonePricePlot)  ' buy signal at lower band
                ' If previous bar high was at or above middle band and signal bar high is below middle band and the close is below the factor of Donchian channel then sell
            ElseIf (fDonchHigh(nRec - 1) >= fMiddleDonch(nRec - 1)) And (fDonchHigh(nRec) < fMiddleDonch(nRec)) And fClose(nRec) < fBelow Then
                ' The high has just dropped under the middle band and the close is below fBelow.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nRec, fMiddleDonch(nRec), enuPCDChartZone.enuChartZonePricePlot)  ' sell signal at middle band
            End If
        Next nRec
        Exit Sub

    End Sub
End Class
