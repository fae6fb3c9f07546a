' Turns pivot reversals into long and short signals, using countback lines built from the high and
' low series as input to the pivot calculation. CreatePlot and CreateSignals both call bPivotBars,
' which fills a per-bar array with 1 for a long mark, -1 for a short mark and 0 otherwise. Each
' caller then turns every nonzero entry into a signal. CreatePlot also passes its plot object, so
' bPivotBars draws pivot and level lines as it walks the bars. Count feeds the countback
' calculation, and Use Threshold adds a close-price filter on each reversal.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CGuppyCBLSystem
	Inherits CSystemBase

    ''' <summary>
    ''' Count defaults to 3 and ValidParameters limits it to 0 through 4; Use Threshold defaults to
    ''' off (0). Of the three display slots, bPivotBars uses slot 0 for buy lines and any threshold
    ''' line, slot 1 for sell lines and slot 2 for pivots.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Guppy CBL System", "GuppyCBL", "Buys and sells on pivot reversals confirmed by Guppy countback lines.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, "Count", enuParamType.enuParamTypeInteger, 3)
        InitializeParameters(1, "Use Threshold", enuParamType.enuParamTypeBoolean, 0)
        InitializeParameterDisplaySettings(0, 0, 4)
        InitializeDisplaySettings(3, New String() {"Buy Level", "Sell Level", "Pivot"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Only Count is range-checked; elsewhere Use Threshold is off when it is 0 and on for
            ' any other value.
            If (ParameterValue(0) < 0) OrElse (ParameterValue(0) > 4) Then
                sErrorDescription = "The Count parameter must be between 0 and 4."
                ValidParameters = False
                Exit Function
            End If

            ValidParameters = True

        Catch oExc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afPivotArr() As Single
            Dim lEndRec As Integer, lRec As Integer

            lEndRec = oDP.NumRec - 1
            ReDim afPivotArr(0 To lEndRec)

            ' With no records lEndRec is -1, so ReDim gives an empty array and the method returns
            ' before any pivot work.
            If lEndRec < 0 Then Exit Sub

            ' ReDim leaves every element at 0, so bars where bPivotBars writes nothing produce no
            ' signal. A False return, from fewer than 22 bars or a failed countback, leaves the
            ' chart with no signals.
            If bPivotBars(oDP, oIndicators, afPivotArr, True, oPlot) = False Then Exit Sub

            For lRec = 0 To lEndRec
                If afPivotArr(lRec) > 0 Then oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
                If afPivotArr(lRec) < 0 Then oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            Next lRec

        Catch oExc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afPivotArr() As Single
            Dim lEndRec As Integer, lRec As Integer, StartRec As Integer

            lEndRec = oDP.NumRec - 1
            ReDim afPivotArr(0 To lEndRec)
            ' No signal is issued before bar 100 even if the requested range starts earlier:
            ' nStartRec 40 starts the scan at 100. The pivots themselves are still computed from
            ' bar 21 over the whole series.
            StartRec = Math.Max(nStartRec, 100)

            If lEndRec < StartRec Then Exit Sub

            If bPivotBars(oDP, oIndicators, afPivotArr, False, Nothing) = False Then Exit Sub

            For lRec = StartRec To lEndRec
                ' The loop runs to the last record, so nEndRec clips it here: a mark at bar 150
                ' with nEndRec 120 is skipped.
                If (afPivotArr(lRec) > 0) And (lRec >= nStartRec) And (lRec <= nEndRec) Then oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
                If (afPivotArr(lRec) < 0) And (lRec >= nStartRec) And (lRec <= nEndRec) Then oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            Next lRec

        Catch oExc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

#If Not ccLambda Then
    ''' <summary>
    ''' Needs at least 22 records. It walks bars 21 onward and feeds each bar plus both countback
    ''' series to the pivot calculator, which updates the pivot state passed by reference.
    ''' afLongIndicator receives the +1, -1 or 0 marks.
    ''' </summary>
    Private Function bPivotBars(ByRef oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByVal bPlot As Boolean, ByRef oPlot As CSystemPlotBase) As Boolean
        ' Sizes the four-slot pivot history arrays (indices 0 to 3), and the same value is passed
        ' to the initializer.
        Dim lPivotCTR As Integer = 3
        Dim alPivotPrice(0 To lPivotCTR) As Integer, alPivotRec(0 To lPivotCTR) As Integer, afPVs() As Single, afPVsignal() As Single
        Dim bNewPV As Boolean, lPivotCount As Integer
        Dim lLastPV As Integer, fPreviousPV As Single
        Dim fCurrentPrice As Single, fCurrentPV As Single
        Dim lRec As Integer, lEndRec As Integer
        Dim afHigh() As Single, afLow() As Single, afClose() As Single, afCBLhi() As Single, afCBLlo() As Single

        ReDim afCBLhi(0 To oDP.NumRec - 1)
        ReDim afCBLlo(0 To oDP.NumRec - 1)

        ReDim afPVs(0 To lPivotCTR)
        ReDim afPVsignal(0 To lPivotCTR)

        lRec = 21
        If lRec >= oDP.NumRec Then
            bPivotBars = False
            Exit Function
        End If

        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afClose = oDP.ArrClose

        ' The high and low countback series are computed over every record. If either calculation
        ' fails, the whole pass is abandoned.
        If CGuppyCBL.CalculateCountback(0, oDP.NumRec, oDP.ArrHigh, CInt(ParameterValue(0)), True, afCBLhi) = False Then
            bPivotBars = False
            Exit Function
        End If

        If CGuppyCBL.CalculateCountback(0, oDP.NumRec, oDP.ArrLow, CInt(ParameterValue(0)), False, afCBLlo) = False Then
            bPivotBars = False
            Exit Function
        End If

        'indicator call
        oIndicators.indInitializeWTPivots(afHigh, afLow, afClose, lLastPV, fPreviousPV, lPivotCount, alPivotPrice, afPVs, _
                                            alPivotRec, afPVsignal, bNewPV, lPivotCTR, 21)

        lEndRec = oDP.NumRec - 1

        ' The loop starts at bar 21, the same start given to the initializer.
        ' bCalculateGuppyPivots returns the current pivot value and updates bNewPV and lLastPV
        ' through its reference arguments.
        For lRec = 21 To lEndRec
            'indicator call
            fCurrentPV = CDevPivots.bCalculateGuppyPivots(afHigh(lRec), afLow(lRec), afClose(lRec), afClose, lRec, lLastPV, fPreviousPV, _
                                                            lPivotCount, alPivotPrice, afPVs, alPivotRec, afPVsignal, bNewPV, fCurrentPrice, afCBLlo, afCBLhi)

            If bNewPV Then
                'have to draw each pivot individually.  can't draw the last pivot
                'because we don't know when it ended
                If bPlot Then
                    ' Draws the completed pivot from slot 0 of the history with display slot 2.
                    oPlot.PlotPriceLine(alPivotRec(0), afPVsignal(0), alPivotPrice(0), afPVs(0), ArrLineColor(2), ArrLineStyle(2), ArrLineWidth(2))
                End If

                ' An lLastPV of 1 marks a long. With Use Threshold on, the close must fall below
                ' 2*fCurrentPV - afPVs(0). For example, fCurrentPV 10 and afPVs(0) 12 give 8, so a
                ' close of 7.5 marks the bar and 8.5 does not.
                If (lLastPV = 1) And bNewPV Then
                    bNewPV = False
                    If (oDP.ArrClose(lRec) < (2 * fCurrentPV) - afPVs(0)) Or ParameterValue(1) = 0 Then
                        afLongIndicator(lRec) = 1
                    End If

                    If bPlot Then oPlot.PlotPriceLine(alPivotPrice(0), fCurrentPV, lRec, fCurrentPV, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))
                    If (bPlot) And (ParameterValue(1) <> 0) Then oPlot.PlotPriceLine(alPivotPrice(0), (2 * fCurrentPV) - afPVs(0), lRec, (2 * fCurrentPV) - afPVs(0), ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))

                ElseIf (lLastPV = -1) And bNewPV Then
                    ' An lLastPV of -1 marks a short, filtered the same way but reflected through
                    ' afPVsignal(0), and the close must be above the level. For example,
                    ' fCurrentPV 10 and afPVsignal(0) 9 give 11.
                    bNewPV = False
                    If (oDP.ArrClose(lRec) > (2 * fCurrentPV) - afPVsignal(0)) Or ParameterValue(1) = 0 Then
                        afLongIndicator(lRec) = -1
                    End If

                    If bPlot Then oPlot.PlotPriceLine(alPivotRec(0), fCurrentPV, lRec, fCurrentPV, ArrLineColor(1), ArrLineStyle(1), ArrLineWidth(1))
                    If bPlot And (ParameterValue(1) <> 0) Then oPlot.PlotPriceLine(alPivotRec(0), (2 * fCurrentPV) - afPVsignal(0), lRec, (2 * fCurrentPV) - afPVsignal(0), ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))

                Else
                    ' Any other lLastPV clears the mark on this bar.
                    afLongIndicator(lRec) = 0
                End If

            End If
        Next lRec

        Return True

    End Function
#End If
End Class
