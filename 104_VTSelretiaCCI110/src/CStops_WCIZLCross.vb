' Supplies an exit stop that closes a trade when the CCI crosses zero against the position. A long
' exits when the CCI moves from above zero to zero or below, and a short when it moves from below
' zero to zero or above. CalculateExit reads the period parameter, requires enough bars before
' entry, and computes the CCI once. It then scans bar by bar from after entry and rewrites
' tExitInfo at the first crossing. Summary builds a display string from the price unit, and Plot
' adds nothing.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_WCIZLCross
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("WCI Zero Line Cross Stop", "WCI ZLC", "Exits a long when the CCI crosses down through zero, a short when it crosses up through it.")
        ' One parameter, CCI periods, defaults to 14 and is read back as position 0.
        InitializeParameters(1, New String() {"CCI Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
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
                ' sSum stays Nothing when Unit matches none of the four cases.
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
            ' With under 2 periods the stop stays inactive.
            If nCCILength < 2 Then Exit Sub

            ' Once the check below passes, entry is at least 2 × periods, so this always equals
            ' entry + 1. The prior-bar index read in the loops is then the entry bar itself.
            Dim lStartRec As Integer = Math.Max(lEntryRec + 1, 2 * nCCILength)

            arrHigh = oDP.ArrHigh : arrLow = oDP.ArrLow : arrClose = oDP.ArrClose

            ' Entries before bar 2 × periods leave the stop inactive. With 14 periods, entry 27 is
            ' rejected and entry 28 is the first accepted.
            If lEntryRec < (2 * nCCILength) Then Exit Sub
            tExitInfo.bActive = True

            ' The CCI window starts 2 × nCCILength − 1 bars before entry, clamped to 0. For
            ' example, entry 40, length 14 and exit bar 60 give start 13 and count 48, up to bar 60.
            oIndicators.indCCI(Math.Max(0, lEntryRec - (2 * nCCILength) + 1), tExitInfo.nExitBar - lEntryRec + (2 * nCCILength), _
                                arrHigh, arrLow, arrClose, nCCILength, sCCI)
            Dim li_ExitOnHookCCI As Integer

            If bLong Then
                For li_ExitOnHookCCI = lStartRec To tExitInfo.nExitBar
                    ' A long needs a strictly positive prior bar. A prior of 12 followed by −3
                    ' exits, but a prior of exactly 0 followed by −5 does not.
                    If sCCI(li_ExitOnHookCCI) <= 0 And sCCI(li_ExitOnHookCCI - 1) > 0 Then
                        ' The first crossing wins and replaces nExitBar. Without one, nExitBar
                        ' stays as passed in.
                        tExitInfo.nExitBar = li_ExitOnHookCCI
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    End If
                Next li_ExitOnHookCCI
            Else
                For li_ExitOnHookCCI = lStartRec To tExitInfo.nExitBar
                    ' Short mirror: a prior of −8 followed by 0 exits, because zero itself counts
                    ' on the current bar.
                    If sCCI(li_ExitOnHookCCI) >= 0 And sCCI(li_ExitOnHookCCI - 1) < 0 Then
                        tExitInfo.nExitBar = li_ExitOnHookCCI
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    End If
                Next li_ExitOnHookCCI
            End If

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves the chart unchanged; the Try body is empty, so the handler and its Exit Sub never
    ''' run.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim tempSource As String = String.Empty
        Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
            Exit Sub
        End Try
    End Sub
End Class
