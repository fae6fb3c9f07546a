' Supplies an exit stop that closes a trade once the CCI stops swinging: over a rolling window it
' takes the highest and lowest CCI values and exits at the first bar after entry where their
' spread drops below a fixed band. The constructor registers three parameters, and CalculateExit
' reads them back by position through ParameterValue. Summary builds a display string from the
' price unit. CalculateExit computes the CCI once over a span that reaches back before entry,
' derives rolling extremes from that series, then scans forward and rewrites tExitInfo at the
' first qualifying bar.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_WCIFlat
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("WCI Flat Stop", "WCI Flat", "Exits once the highest and lowest CCI over the window lie closer together than the band.")
        ' Defaults are 14 CCI periods, a 5-bar window and a band of 60. CalculateExit reads them
        ' as positions 0, 1 and 2, so reordering this list changes what each value controls.
        InitializeParameters(3, New String() {"CCI Periods", "Window", "Band"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {14, 5, 60})
        InitializeDisplaySettings(0)
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

#Region "Summary"
    ''' <summary>
    ''' Returns Nothing when Unit matches none of the four cases, or when the filtered handler
    ''' catches an error, because sSum is then never assigned.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sSum As String, sSum1 As String
            Dim tempSource As String = String.Empty
            Try
                Dim startValue As Single = ParameterValue(0)
                Select Case Unit
                    Case enuPriceUnit.enuPriceUnitPercent : sSum1 = "Sample Stop with a stop of " & Format(startValue) & " percent."
                    Case enuPriceUnit.enuPriceUnitATR : sSum1 = "Sample Stop with a stop of " & Format(startValue) & " ATR."
                    Case enuPriceUnit.enuPriceUnitPoints : sSum1 = "Sample stop with a stop of " & Format(startValue) & " points."
                    Case enuPriceUnit.enuPriceUnitPip : sSum1 = "Sample Stop with a stop of " & Format(startValue) & " PIP."
                End Select
                sSum = sSum1
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
                modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
            End Try
            Return sSum
        End Get
    End Property
#End Region
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Dim sCCI() As Single
        Dim nCCIHistoryLength As Integer
        Dim tempSource As String = String.Empty
        Try
            Dim arrHigh() As Single, arrLow() As Single, arrClose() As Single
            ' Position 1 is the window over which the highest and lowest CCI are taken. A window
            ' under 1 leaves the stop inactive.
            Dim nCCILength As Integer = ParameterValue(1)
            If nCCILength < 1 Then Exit Sub

            ' These arrays go to the highest and lowest routines as output arguments, and the scan
            ' below then reads them by bar index.
            Dim arr_HH() As Single = New Single(nCCILength - 1) {}
            Dim arr_LL() As Single = New Single(nCCILength - 1) {}
            Dim arr_Bands() As Single = New Single(nCCILength - 1) {}


            Dim fBandAmount As Single
            fBandAmount = ParameterValue(2)

            nCCIHistoryLength = ParameterValue(0)
            ' Fewer than 2 CCI periods also returns with tExitInfo untouched, including bActive.
            If nCCIHistoryLength < 2 Then Exit Sub

            ' The scan never begins before the bar after entry, nor before bar 2 × periods, so the
            ' CCI there has at least twice its period of bars behind it.
            Dim lStartRec As Integer = Math.Max(lEntryRec + 1, 2 * nCCIHistoryLength)

            arrHigh = oDP.ArrHigh : arrLow = oDP.ArrLow : arrClose = oDP.ArrClose

            ' The CCI spans from 2 × periods − 1 bars before entry through the exit bar. Entry 50,
            ' 14 periods and exit bar 80 give start 23 and count 58, ending at bar 80. A False
            ' return leaves the stop inactive.
            If Not (oIndicators.indCCI(Math.Max(0, lEntryRec - (2 * nCCIHistoryLength) + 1), _
                                        tExitInfo.nExitBar - lEntryRec + (2 * nCCIHistoryLength), arrHigh, arrLow, arrClose, _
                                        nCCIHistoryLength, sCCI)) Then Exit Sub

            ' Rolling extremes cover entry through the exit bar, 31 bars for entry 50 and exit 80,
            ' each taken over a window-length lookback.
            If Not (oIndicators.indHighestHigh(lEntryRec, tExitInfo.nExitBar - lEntryRec + 1, sCCI, nCCILength, arr_HH)) Then Exit Sub
            If Not (oIndicators.indLowestLow(lEntryRec, tExitInfo.nExitBar - lEntryRec + 1, sCCI, nCCILength, arr_LL)) Then Exit Sub

            ' Trades shorter than one window never activate. bActive is set only past this check,
            ' after all three indicator calls have succeeded.
            If tExitInfo.nExitBar < (lEntryRec + nCCILength) Then Exit Sub
            tExitInfo.bActive = True


            ' Scanning starts a full window after lStartRec: entry 50, 14 periods and window 5
            ' give lStartRec 51, so bar 56 is the first tested. The test does not depend on trade
            ' direction.
            For li_BandCond = (lStartRec + nCCILength) To tExitInfo.nExitBar

                ' A flat CCI means a narrow spread. A highest of 40 and a lowest of −10 give 50,
                ' which is under the default band of 60, so the stop fires on that bar. If no bar
                ' qualifies, nExitBar keeps its incoming value.
                If arr_HH(li_BandCond) - arr_LL(li_BandCond) < fBandAmount Then
                    tExitInfo.nExitBar = li_BandCond
                    tExitInfo.nSigExit = CType(320, enuStops)
                    Exit Sub
                End If

            Next li_BandCond


        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves the chart unchanged; the Try body is empty.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim tempSource As String = String.Empty
        Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
End Class
