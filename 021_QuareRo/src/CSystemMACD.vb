' Looks for divergence between the close and the MACD. RunSignals computes the MACD from the close
' and finds its zigzag turning points. It passes the pivots, the close and the MACD to
' GenericDivergence, which adds the signals and, when plotting, draws them. In plot mode
' RunSignals then draws a two-tick scale from the MACD's minimum to its maximum, the MACD line and
' the signal markers. CreateSignals runs without a plot on a range the caller gives; CreatePlot
' runs on every record with one.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CSystemMACD : Inherits CSystemBase
    Public Sub New()
        InitializeDescription("MACD Divergence", "MACD", "Signals where the close and the MACD diverge at the MACD's zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        ' Indexes 0 and 1 feed indMACD and indexes 2 and 3 feed GenericDivergence; only the first
        ' two count toward WarmupPeriod.
        InitializeParameters(4, New String() {"Short Periods", "Long Periods", "Divergence Periods", "Confirm Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {12, 26, 50, 50})
        InitializeDisplaySettings(2, New String() {"MACD", "Divergence"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' A tie returns the short period; with the defaults of 12 and 26 the warmup is 26.
            Select Case afMaxParm(0)
                Case Is >= afMaxParm(1)
                    Return (CInt(afMaxParm(0)))
                Case Else
                    Return (CInt(afMaxParm(1)))
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' The Catch only runs when FilterNativeException returns True; any other exception
            ' propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                            ByVal oDP As CNSDPBase, _
                                            ByVal oSignals As CSignalsBase, _
                                            ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, _
                        oDP, oSignals, oIndicators, _
                        Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, _
                        oDP, oSignals, oIndicators, _
                        oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean)
        Dim afMACD() As Single = Nothing
        ' Four-slot scale arrays; only slots 0 and 1 are filled below, matching the tick count of
        ' 2 passed to PlotFullScaleCustom.
        Dim afSignal() As Single = New Single(3) {}

        Dim nShortPeriods As Integer = CInt(mafParamValue(0))
        Dim nLongPeriods As Integer = CInt(mafParamValue(1))
        Dim nDivergePeriods As Integer = CInt(mafParamValue(2))
        Dim nConfirmPeriods As Integer = CInt(mafParamValue(3))
        Dim nDataLength As Integer
        Dim alpivothigh() As Integer = Nothing, alpivotlow() As Integer = Nothing
        Dim nIndex As Integer
        Dim fHigh As Single, fLow As Single
        Dim asDesc() As String = New String(3) {}
        ' A fixed swing size handed to the zigzag; it is not one of the user parameters.
        Dim fSwingSize As Single = 25

        nDataLength = (lEndRec - lStartRec) + 1

        ' Exits without signals on an empty or reversed range, a period below 1, or a negative
        ' index.
        If (nDataLength <= 0) Or (nShortPeriods < 1) Or (nLongPeriods < 1) Then
            Exit Sub
        ElseIf lEndRec < 0 Then
            Exit Sub
        ElseIf lStartRec < 0 Then
            Exit Sub
        ElseIf lStartRec > lEndRec Then
            Exit Sub
        End If

        '///////////////////////////////////////////////////////////////////////////////////////////////////////////////
        ' calculate the MACD first

        If oIndicators.indMACD(lStartRec, nDataLength, oDP.ArrClose(), _
                                nShortPeriods, nLongPeriods, afMACD) = False Then Exit Sub

        ' The zigzag always starts at record 0 and spans lEndRec + 1 records, wider than the MACD
        ' range whenever lStartRec > 0. afMACD is passed as both of its series arguments.
        If oIndicators.indZigZagOld(0, lEndRec + 1, _
                                    afMACD, _
                                    afMACD, fSwingSize, _
                                    alpivothigh, alpivotlow) = False Then Exit Sub

        ' afMACD also fills both bound arguments, and the line-setting arrays and the trailing 1
        ' are passed straight through.
        GenericDivergence(lStartRec, lEndRec, _
                            nDivergePeriods, nConfirmPeriods, _
                            alpivothigh, alpivotlow, oDP.ArrClose(), _
                            afMACD, _
                            bPlot, afMACD, afMACD, _
                            manLineColor, manLineStyle, manLineWidth, 1, _
                            oDP, oSignals, oPlot)

        If bPlot = True Then
            nIndex = GetStartIndex(afMACD)
            ' The minimum starts at the offset GetStartIndex returns, so entries before it are
            ' left out, while the maximum reads the whole range.
            fLow = oIndicators.indMin(lStartRec + nIndex, nDataLength - nIndex, afMACD)
            fHigh = oIndicators.indMax(lStartRec, nDataLength, afMACD)
            afSignal(0) = fLow
            asDesc(0) = ""
            afSignal(1) = fHigh
            asDesc(1) = ""

            ' The same afMACD array serves as both bounds for the scale, the line and the signals,
            ' so all three share one vertical mapping.
            oPlot.PlotFullScaleCustom(2, _
                                        afSignal, asDesc, _
                                        afMACD, afMACD, True, _
                                        oPlot.Palette(enuPCDPalette.enuPalScale))

            oPlot.PlotFullIndicator(lStartRec + nIndex, _
                                    lEndRec, _
                                    afMACD, _
                                    manLineColor(0), manLineStyle(0), manLineWidth(0), _
                                    afMACD, afMACD)


            ' CType throws if oSignals is not a CSignalsExBase at runtime; the exception then
            ' reaches the Catch filter in CreatePlot.
            oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afMACD, afMACD)
        End If
    End Sub

End Class
