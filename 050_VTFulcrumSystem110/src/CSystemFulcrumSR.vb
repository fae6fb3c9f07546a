Imports ZenveLor

''' <summary>
''' Emits an S/R level signal when the close lies near a recent confirmed pivot.
''' </summary>
Public Class CSystemFulcrumSR
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Fulcrum S/R", "FulcrumSR", "Marks each bar whose close lies within a cushion of ATRs of a recent confirmed pivot, and draws that support or resistance level.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(4, New String() {"Pivot Sensitivity (ATRs)", "Level Cushion (ATRs)", "Pivot Lookback", "ATR Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {2, 0.5, 50, 14})
        InitializeDisplaySettings(1, New String() {"S/R Level"})
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' All records are processed and lines are drawn.
            CalculatePivots(oDP, oIndicators, oPlot, True, oSignals, 0, oDP.NumRec - 1)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo) 'catch ALL exceptions (but gracefully handle/write to log file only NON-NATIVE exceptions!)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub 'CreatePlot

    Public Overrides Sub CreateSignals(ByVal nStartRec As Int32, ByVal nEndRec As Int32, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' With Nothing passed and bPlot False, oPlot is never touched.
            CalculatePivots(oDP, oIndicators, Nothing, False, oSignals, nStartRec, nEndRec)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo) 'catch ALL exceptions (but gracefully handle/write to log file only NON-NATIVE exceptions!)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub 'CreateSignals

    '------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Int32
        ' afMaxParam(1) is the largest value of parameter 1, which also sets the first bar
        ' processed in CalculatePivots.
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            'use pivot as warmup period
            WarmupPeriod = afMaxParam(1)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo) 'catch ALL exceptions (but gracefully handle/write to log file only NON-NATIVE exceptions!)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function
    '------------------------------------------------------------

    '***************************************************************************************************************************

    Private Function CalculatePivots(ByRef oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByRef oSignals As CSignalsBase, ByVal nStartRec As Int32, ByVal nEndRec As Int32) As Boolean
        ' VB array bounds are upper bounds, so the pivot arrays hold NumRec + 1 slots.
        Dim nHowFar As Int32 = oDP.NumRec 'how far back to go - length of charts
        Dim fPivotSense As Single = ParameterValue(0)

        Dim nPivotType As Int32, nNewPivotBar As Int32
        Dim fNewPivot As Single
        'low pivots indicate a rising market and high pivots a falling market
        Dim afHigh() As Single, afLow() As Single, afClose() As Single, afATR() As Single, anLowBar(nHowFar) As Int32, afLowPivot() As Single, _
            anHighBar(nHowFar) As Int32, afHighPivot() As Single
        'pivot index
        Dim bPivotsChanged As Boolean
        'system variables
        Dim fPivotSenseATR As Single, fQualifyPivotFound As Single
        Dim nPivotLookbackBar As Int32
        Dim nPivotLookback As Int32
        'loop variables
        Dim fMemFound As Single
        Dim nPivotFound As Int32

        'copy into arrays for easier calculations
        afATR = New Single(oDP.NumRec - 1) {}
        afLowPivot = New Single(nHowFar) {}
        afHighPivot = New Single(nHowFar) {}
        ' Parameter 1 is the ATR multiple for the match cushion and also sets the start bar.
        fPivotSenseATR = ParameterValue(1)

        'calculation
        nPivotLookbackBar = 2 * CInt(ParameterValue(1)) + 1
        ' For example, parameter 1 of 2 starts at bar 5. With too little data, or if the ATR
        ' calculation fails, nothing is emitted.
        If nPivotLookbackBar <= oDP.NumRec - 1 Then
            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            afClose = oDP.ArrClose
            nPivotLookback = ParameterValue(2)
            'calculate ATR
            If Not oIndicators.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, _
                ParameterValue(3), afATR) Then Exit Function

            'initialize pivot index and pivots themselves and save copies of the pivot variables for comparisons
            CPivots.bInitializePivots(afHigh, afLow, afClose, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, bPivotsChanged, nHowFar, nPivotLookbackBar)

            'calculate the remaining part and draw the lines
            For i = nPivotLookbackBar To oDP.NumRec - 1

                'get new pivot if one should be present 
                CPivots.bCalculatePivots(afHigh(i), afLow(i), afClose(i), afClose, i, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, fPivotSense, bPivotsChanged, afATR)

                'find the qualifying pivot within the dollar range in the price data
                fQualifyPivotFound = fPivotSenseATR * afATR(i)
                ' The cushion scales with ATR. For example, 0.5 times ATR 2 gives 1, so a close of
                ' 100 matches pivots strictly between 99 and 101.
                nPivotFound = CPivots.nFindPivots(i, afClose(i), afLowPivot, afHighPivot, anLowBar, anHighBar, fQualifyPivotFound, nPivotLookback, nHowFar, fMemFound)

                'draw graph
                If nPivotFound >= 0 And i >= nStartRec And i <= nEndRec And i > nPivotLookback Then
                    ' The pivot walk always starts at the start bar whatever nStartRec is, so the
                    ' range bounds only filter the output.
                    oSignals.AddSignal(enuSignals.enuSignalsSRLevel, i)
                    ' The line is horizontal at the pivot price, from the pivot's bar to the
                    ' current bar.
                    If bPlot Then oPlot.PlotPriceLine(nPivotFound, fMemFound, i, fMemFound, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))
                End If

            Next i
        End If

    End Function

End Class
