' Implements a trailing exit stop driven by the CCI indicator on top of ZenveLor.CStopBase. The
' constructor registers the description, two parameters (CCI period, default 14, and hook size,
' default 40), display settings and stop options. CalculateExit computes CCI over a window around
' the entry bar and follows the highest (long) or lowest (short) CCI bar by bar. It pulls
' tExitInfo.nExitBar earlier to the first bar whose CCI pulls back from that extreme by the hook
' size. Exceptions accepted by modOTError.FilterNativeException are logged rather than rethrown.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_WCIHook
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("WCI Hook Stop", "WCI Hook", "Exits a long once the CCI falls the hook size below its highest value since entry, a short once it rises that far above its lowest.")
        ' Parameter order matters: index 0 is read as the CCI period and index 1 as the hook size,
        ' both here and in CalculateExit.
        InitializeParameters(2, New String() {"CCI Periods", "Hook Size"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {14, 40})
        InitializeDisplaySettings(0)
        ' Registers the stop with points as its price unit, among the base class's other stop
        ' options.
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

#Region "Summary"
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sSum As String, sSum1 As String
            Dim tempSource As String = String.Empty
            Try
                Dim startValue As Single = ParameterValue(0)
                ' The wording follows Unit; with points and a period of 14 the text reads "Sample
                ' stop with a stop of 14 points."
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
    ''' <summary>
    ''' A trailing hook: exits a long once the CCI falls nCCIValueBack below the highest CCI seen
    ''' since entry. A short exits once the CCI rises that far above the lowest.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Dim sCCI() As Single
        Dim tempSource As String = String.Empty
        Try
            Dim arrHigh() As Single, arrLow() As Single, arrClose() As Single
            ' The Single parameter is converted to Integer, and a period below 2 returns before
            ' anything in tExitInfo is set.
            Dim nCCILength As Integer = ParameterValue(0)
            If nCCILength < 2 Then Exit Sub
            Dim nCCIValueBack As Single = ParameterValue(1)
            arrHigh = oDP.ArrHigh : arrLow = oDP.ArrLow : arrClose = oDP.ArrClose

            ' The stop is marked active before the search; if no bar triggers, nExitBar keeps the
            ' value passed in.
            tExitInfo.bActive = True
            ' The scan starts after entry but never before bar 2*nCCILength; for example, entry 10
            ' with period 14 starts at bar 28.
            Dim lStartRec As Integer = Math.Max(lEntryRec + 1, 2 * nCCILength)
            ' The window begins 2*nCCILength-1 bars before entry (clamped at 0) and its count
            ' reaches the incoming exit bar. sCCI is then indexed by the same bar numbers as the
            ' price arrays.
            oIndicators.indCCI(Math.Max(0, lEntryRec - (2 * nCCILength) + 1), tExitInfo.nExitBar - lEntryRec + (2 * nCCILength), arrHigh, arrLow, arrClose, nCCILength, sCCI)
            ' Both extremes start at the CCI of the entry bar. Bars between entry and lStartRec
            ' never update them.
            Dim nLookUpValue As Single = sCCI(lEntryRec)
            Dim nLookBackValue As Single = sCCI(lEntryRec)
            Dim nExitHook As Integer

            If bLong Then
                For nExitHook = lStartRec To tExitInfo.nExitBar
                    ' For example, an entry CCI of 50 that climbs to 180 with a back value of 40
                    ' exits at the first CCI of 140 or below.
                    If sCCI(nExitHook) <= nLookUpValue - nCCIValueBack Then
                        tExitInfo.nExitBar = nExitHook
                        ' The first trigger overwrites the exit bar and ends the search, so only
                        ' an earlier exit can result.
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    ElseIf sCCI(nExitHook) > nLookUpValue Then
                        nLookUpValue = sCCI(nExitHook)
                    End If
                Next nExitHook
            Else
                For nExitHook = lStartRec To tExitInfo.nExitBar
                    ' For example, an entry CCI of -60 that falls to -150 with a hook of 40 exits
                    ' at the first CCI of -110 or above.
                    If sCCI(nExitHook) >= nLookBackValue + nCCIValueBack Then
                        tExitInfo.nExitBar = nExitHook
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    ElseIf sCCI(nExitHook) < nLookBackValue Then
                        nLookBackValue = sCCI(nExitHook)
                    End If
                Next nExitHook
            End If
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            ' The exception is swallowed, so tExitInfo keeps whatever was set before the failure,
            ' including bActive.
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim tempSource As String = String.Empty
        Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), tempSource)
            modOTError.LogError(e, Err().Number, Err().Description, e.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + tempSource, False)
        End Try
    End Sub
End Class
