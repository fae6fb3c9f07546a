' Produces long and short signals from an opening range whose upper and lower bounds come, bar by
' bar, from two indicator calls driven by an hour and a minute parameter. CreateSignals and
' CreatePlot both go through RunSignals. Signal creation passes the caller's record span. Plotting
' passes every record and sets the plot flag, so the indicators also draw their lines, and it
' still adds signals. Line style slot 1 holds the upper bound and slot 0 the lower.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemGapRange
    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Gap Range", "GAPRNG", "Long when a bar closes above the opening range after trading into it, short when it closes below it.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Two integer parameters, defaulting to 0 and 30; RunSignals rounds each to Integer and
        ' passes them, in this order, to both indicator calls.
        InitializeParameters(2, New String() {"After Hour", "After Minute"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {0, 30})
        ' The order here fixes the style slots: slot 0 is the lower line and slot 1 the upper,
        ' matching the manLineColor indexes used in RunSignals.
        InitializeDisplaySettings(2, New String() {"Open Range Lower", "Open Range Upper"})
    End Sub

    ''' <summary>
    ''' Returns 1 for any parameters; if the filter catches an exception, the function falls off the
    ''' end and yields 0.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "WarmupPeriod"

        Dim sEF As String = String.Empty

        Try
            Return 1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals( _
                                    ByVal nStartRec As Integer, _
                                    ByVal nEndRec As Integer, _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase)

        Const sPROC As String = "CreateSignals"

        Dim sEF As String = String.Empty

        Try
            Call RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, False, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sPROC As String = "CreatePlot"
        Dim sEF As String = String.Empty

        Try
            ' Spans every record, so plotting also adds signals for the whole series to oSignals.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, True, oPlot)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEF)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEF, False)
        End Try

    End Sub

    Private Sub RunSignals(ByVal nStartRec As Integer, _
                           ByVal nEndRec As Integer, _
                           ByVal oDP As ZenveLor.CNSDPBase, _
                           ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, _
                           ByVal bPlot As Boolean, _
                           ByVal oPlot As CSystemPlotBase)

        Const sPROC As String = "CreateSignals"

        Dim adClose() As Single
        Dim adHigh() As Single
        Dim adLow() As Single

        Dim afTopOpenRange() As Single
        Dim afBottomOpenRange() As Single

        Dim nR As Integer

        adHigh = oDP.ArrHigh()
        adLow = oDP.ArrLow()
        adClose = oDP.ArrClose()

        afTopOpenRange = Nothing
        afBottomOpenRange = Nothing

        ' The count argument is the inclusive span, e.g. records 10 to 19 give 10. If either
        ' indicator call returns False, no signals are added. The loop relies on both arrays
        ' having been filled by successful calls.
        If Not CIndicatorOpenRangeUpper.indOpenRangeUpper(oDP, nStartRec, nEndRec - nStartRec + 1, adClose, adHigh, CInt(mafParamValue(0)), CInt(mafParamValue(1)), bPlot, oPlot, manLineColor(1), manLineWidth(1), manLineStyle(1), afTopOpenRange) Then Return

        If Not CIndicatorOpenRangeLower.indOpenRangeLower(oDP, nStartRec, nEndRec - nStartRec + 1, adClose, adLow, CInt(mafParamValue(0)), CInt(mafParamValue(1)), bPlot, oPlot, manLineColor(0), manLineWidth(0), manLineStyle(0), afBottomOpenRange) Then Return

        For nR = nStartRec To nEndRec
            ' Long when the bar dipped below the upper bound yet closed above it, e.g. upper 50.0,
            ' low 49.8, close 50.3. ElseIf gives long precedence. A short needs the high above the
            ' lower bound and the close below it. And evaluates both operands in each test.
            If adClose(nR) > afTopOpenRange(nR) And adLow(nR) < afTopOpenRange(nR) Then
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, nR)
            ElseIf adClose(nR) < afBottomOpenRange(nR) And adHigh(nR) > afBottomOpenRange(nR) Then
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, nR)
            End If
        Next

    End Sub
End Class
