' Supplies an exit stop that fires when the CCI hooks back from an extreme. For a long, the prior
' bar's CCI must be above the extreme level and the current bar must fall by at least the hook
' size; a short mirrors this below the negated level. CalculateExit reads the three registered
' parameters by position and marks the stop active. It then computes the CCI once over a span
' starting before entry, scans forward from just after entry, and rewrites tExitInfo at the first
' hook. Summary builds a display string from the price unit, and Plot adds nothing.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_WCIHFEStop
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("WCI Hook From Extreme Stop", "WCI HFE", "Exits a long when the CCI, above the extreme level on the prior bar, drops by the hook size in one bar; a short mirrors it below the negative level.")
        ' Defaults are 14 periods, an extreme level of 100 and a hook size of 50, read back as
        ' positions 0, 1 and 2.
        InitializeParameters(3, New String() {"CCI Periods", "Extreme Level", "Hook Size"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 100, 50})
        InitializeDisplaySettings(0)
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

#Region "Summary"
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sSum As String, sSum1 As String
            Dim tempSource As String = String.Empty
            Try
                Dim startValue As Single = ParameterValue(0)
                ' If Unit is none of the four listed units, sSum1 is never set and Summary returns
                ' Nothing.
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
        Dim tempSource As String = String.Empty
        Try
            Dim arrHigh() As Single, arrLow() As Single, arrClose() As Single
            Dim nCCILength As Integer = ParameterValue(0)
            ' With under 2 periods the sub returns before bActive is set, so the stop stays
            ' inactive.
            If nCCILength < 2 Then Exit Sub

            ' Both values are Single, so fractional levels and hook sizes are kept as given.
            Dim nCCILookUp As Single = ParameterValue(1)
            Dim nCCIValueBack As Single = ParameterValue(2)
            arrHigh = oDP.ArrHigh : arrLow = oDP.ArrLow : arrClose = oDP.ArrClose
            ' bActive is set before the CCI call, so it stays True even when no hook is found.
            tExitInfo.bActive = True

            ' Starting at max(entry + 1, 2 × periods) keeps nExitHFE − 1 at or after the entry bar
            ' and never below 0. Entry 50 with 14 periods starts at 51; entry 10 starts at 28.
            Dim lStartRec As Integer = Math.Max(lEntryRec + 1, 2 * nCCILength)
            ' The CCI series runs from 2 × periods − 1 bars before entry, clamped to 0, through
            ' the exit bar. Entry 30, 14 periods and exit 45 give start 3 and count 43.
            oIndicators.indCCI(Math.Max(0, lEntryRec - (2 * nCCILength) + 1), tExitInfo.nExitBar - lEntryRec + (2 * nCCILength), arrHigh, arrLow, arrClose, nCCILength, sCCI)
            Dim nExitHFE As Integer

            If bLong Then
                For nExitHFE = lStartRec To tExitInfo.nExitBar
                    ' Long example with the defaults: a prior CCI of 130 and a current CCI of 75
                    ' pass, since 75 ≤ 130 − 50 and 130 > 100. A prior value of exactly 100 does
                    ' not count.
                    If sCCI(nExitHFE) <= sCCI(nExitHFE - 1) - nCCIValueBack And sCCI(nExitHFE - 1) > nCCILookUp Then
                        ' The first qualifying bar replaces the incoming exit bar. With no hook,
                        ' nExitBar is left as passed in.
                        tExitInfo.nExitBar = nExitHFE
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    End If
                Next nExitHFE
            Else
                For nExitHFE = lStartRec To tExitInfo.nExitBar
                    ' Short mirror: a prior CCI of −130 and a current CCI of −75 pass, since −75 ≥
                    ' −130 + 50 and −130 < −100.
                    If sCCI(nExitHFE) >= sCCI(nExitHFE - 1) + nCCIValueBack And sCCI(nExitHFE - 1) < -(nCCILookUp) Then
                        tExitInfo.nExitBar = nExitHFE
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    End If
                Next nExitHFE
            End If

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds nothing to the chart; the Try body is empty.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim tempSource As String = String.Empty
        Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
End Class
