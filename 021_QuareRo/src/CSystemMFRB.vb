' Adds signals when the money flow index crosses its midpoint of 50: long when it rises to or
' through 50, short when it falls to or through 50. RunSignals computes the index from high, low,
' close and volume, and compares each bar with the one before. In plot mode it then draws a fixed
' scale from 0 to 100, the index line and the markers. CreateSignals runs on a range the caller
' gives; CreatePlot runs on every record.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CSystemMFRB : Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Money Flow Index Reversal", "MFRB", "Long when the money flow index rises through 50, short when it falls through 50.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(1, New String() {"MFI Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
        InitializeDisplaySettings(1, New String() {"MFI"})
    End Sub
    '//////////////////////////////////////////////////////////////////////////
    ' MFRB.vb - Money Flow Index Reversals (long/short)
    '//////////////////////////////////////////////////////////////////////////

    Private Const MFI_MIDPOINT As Single = 50.0F

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' The warmup equals the maximum of the MFI period.
            Return (CInt(afMaxParm(0)))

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
        Dim afMFI() As Single = Nothing

        Dim nDataLength As Integer
        Dim nMFIPeriods As Integer = CInt(mafParamValue(0))
        Dim nIndex As Integer
        Dim asDesc() As String = New String(3) {}
        Dim afSignal() As Single = New Single(3) {}
        Dim afOscDummy() As Single, afHiDummy() As Single

        nDataLength = (lEndRec - lStartRec) + 1
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
        If (nDataLength <= 0) Or (nMFIPeriods < 1) Or (nDataLength <= nMFIPeriods) Then
            Exit Sub
        End If
        ' calculate the MFI, to them we apply our signalling algorithm

        If oIndicators.indMoneyFlowIndex(lStartRec, nDataLength, _
                                            oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), _
                                            oDP.ArrVolume(), nMFIPeriods, afMFI) = False Then _
            Exit Sub

        ' Starting at lStartRec + nMFIPeriods keeps the earlier bar, nIndex - 1, at or after
        ' lStartRec + nMFIPeriods - 1.
        For nIndex = lStartRec + nMFIPeriods To lEndRec
            ' A value exactly at 50 counts as a crossing when it is reached, but not as the
            ' starting side. The sequence 48, 50, 52 gives one long signal on the 50 bar, because
            ' on the next bar the earlier 50 is not below 50. Likewise 52, 50, 48 gives a single
            ' short signal.
            If afMFI(nIndex - 1) < MFI_MIDPOINT AndAlso _
                        afMFI(nIndex) >= MFI_MIDPOINT Then

                ' Markers sit at fixed heights, 45 for long and 55 for short, on the system plot
                ' scale rather than at the index value.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nIndex, 45.0F, CType(enuPCDChartZone.enuChartZoneSystemPlot, enuPCDChartZone))
            ElseIf afMFI(nIndex - 1) > MFI_MIDPOINT AndAlso _
                        afMFI(nIndex) <= MFI_MIDPOINT Then

                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nIndex, 55.0F, CType(enuPCDChartZone.enuChartZoneSystemPlot, enuPCDChartZone))
            End If
        Next nIndex

        If bPlot = True Then
            ' ReDim leaves afOscDummy all zero, and the loop sets afHiDummy to 100 from lStartRec
            ' onward. This gives constant bounds of 0 and 100 for the scale, the line and the
            ' signals.
            ReDim afOscDummy(lEndRec) : ReDim afHiDummy(lEndRec)
            For nIndex = lStartRec To lEndRec
                afHiDummy(nIndex) = 100.0F
            Next
            ' Three ticks at 0, 50 and 100 match the count of 3 passed to PlotFullScaleCustom;
            ' slot 3 stays unused.
            afSignal(0) = 0.0F : asDesc(0) = "0"
            afSignal(1) = MFI_MIDPOINT : asDesc(1) = CStr(MFI_MIDPOINT)
            afSignal(2) = 100.0F : asDesc(2) = "100"
            nIndex = GetStartIndex(afMFI)

            oPlot.PlotFullScaleCustom(3, _
                                        afSignal, asDesc, _
                                        afOscDummy, afHiDummy, _
                                        False, _
                                        oPlot.Palette(enuPCDPalette.enuPalScale))

            oPlot.PlotFullIndicator(lStartRec + nIndex, lEndRec, _
                                    afMFI, _
                                    manLineColor(0), manLineStyle(0), manLineWidth(0), _
                                    afOscDummy, afHiDummy)

            ' CType throws if oSignals is not a CSignalsExBase; the exception then reaches the
            ' Catch filter in CreatePlot.
            oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afOscDummy, afHiDummy)
        End If
    End Sub

End Class
