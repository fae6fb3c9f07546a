' Supplies an exit stop that closes a trade when the close meets its least-squares regression
' curve. A long exits once the close is at or below the curve, and a short once it is at or above.
' CalculateExit reads the single period parameter and computes the curve over every bar from 0
' through the current exit bar. It then scans forward from after entry and rewrites tExitInfo at
' the first qualifying bar. Summary builds a display string from the price unit, and Plot adds
' nothing.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_WCILSMA
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("WCI LSMA Stop", "WCI LSMA", "Exits a long when the close falls to its least-squares moving average, a short when it rises to it.")
        ' One parameter, the regression period, defaults to 20 and is read back as position 0.
        InitializeParameters(1, New String() {"LSMA Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {20})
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
        Dim sClose() As Single
        Dim tempSource As String = String.Empty
        Try
            Dim arrClose() As Single = oDP.ArrClose
            Dim nLSMALength As Integer = ParameterValue(0)
            ' The scan starts after entry and no earlier than bar periods + 1. Entry 10 with 20
            ' periods starts at 21; entry 50 starts at 51.
            Dim lStartRec As Integer = Math.Max(lEntryRec + 1, nLSMALength + 1)
            ' A period under 1 returns before bActive is set, leaving the stop inactive.
            If nLSMALength < 1 Then Exit Sub
            tExitInfo.bActive = True
            ' The curve is computed from bar 0 with count exit bar + 1, so sClose covers bars 0
            ' through the exit bar and is read with the same index as arrClose.
            oIndicators.indLinearRegressionCurve(0, tExitInfo.nExitBar + 1, arrClose, nLSMALength, sClose)
            If bLong Then
                Dim i As Integer
                For i = lStartRec To tExitInfo.nExitBar
                    ' Equality counts: a close of 101.5 against a curve value of 101.5 exits the
                    ' long on that bar.
                    If (arrClose(i) <= sClose(i)) Then
                        tExitInfo.nExitBar = i
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    End If
                Next i
            Else
                Dim i As Integer
                For i = lStartRec To tExitInfo.nExitBar
                    ' For a short, a close rising to or above the curve exits. The first such bar
                    ' replaces nExitBar; without one, nExitBar keeps its incoming value.
                    If (arrClose(i) >= sClose(i)) Then
                        tExitInfo.nExitBar = i
                        tExitInfo.nSigExit = CType(320, enuStops)
                        Exit Sub
                    End If
                Next i
            End If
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
