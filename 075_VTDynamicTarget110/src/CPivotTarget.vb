' Two chart indicators built on the library's Williams pivot routines. CPivotDirection runs Wilder
' volatility and then steps the pivot state bar by bar. It writes one value per bar, which stays 0
' until a pivot slot is filled. CPivotTarget calls modPivotTarget.CalculatePivotTarget once for
' the long side and once for the short side. Its Plot gets both arrays through its own
' GetEntryFilterData. ValidParameters, Plot and GetEntryFilterData in both classes wrap their work
' in a filtered catch that logs native exception details.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPivotDirection
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Pivot Direction", "PivotDirection", "Direction of the latest Williams pivot, confirmed by a swing of the sensitivity times the ATR; 0 before the first pivot.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Parameter 0 becomes fSense for the pivot routine and parameter 1 the ATR length; the
        ' defaults are 2 and 14.
        InitializeParameters(2, New String() {"Pivot Sensitivity", "ATR Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, _
                             New Single() {2, 14})
        InitializeDisplaySettings(1, New String() {"Pivot Direction"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim bValidParameters As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' VB And evaluates both sides, so any zero or negative value in either parameter fails
            ' validation.
            If (Me.ParameterValue(0) > 0) And (Me.ParameterValue(1) > 0) Then
                bValidParameters = True
            Else
                sErrorDescription = "Parameter must be greater than zero."
                bValidParameters = False
            End If
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The When filter runs FilterNativeException before the stack unwinds, so it can fill
            ' sNativeInfo with native details. Only exceptions it accepts reach this block, and
            ' bValidParameters then returns its default False.
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return bValidParameters
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                                ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim afCalc() As Single

            ' ParameterValue(1) is a Single, and VB rounds it to the Integer nATRPeriods. Nothing
            ' is plotted when the calculation returns False.
            If Me.CalculateIndicator(0, oDP.NumRec, ParameterValue(0), ParameterValue(1), oDP, oIndicators, afCalc) Then

                ' The same array serves as the plotted data and as both extra array arguments.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afCalc, manLineColor(0), Me.LineStyle(0), Me.LineWidth(0), afCalc, afCalc)

                ' The auto scale is fitted to the range of the same array.
                oPlot.PlotFullScaleAuto(afCalc, afCalc)

            End If
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByRef afLongIndicator() As Single, _
                                ByRef afShortIndicator() As Single, _
                                ByRef bSeperateArrays As Boolean) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim bResult As Boolean
            Dim dummy As Single() = Nothing

            ' If an exception is caught, the function returns its default False.
            bResult = Me.CalculateIndicator(0, oDP.NumRec, ParameterValue(0), ParameterValue(1), oDP, oIndicators, afLongIndicator)
            ' Long and short share one array reference, so both sides read identical values.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False

            GetEntryFilterData = bResult
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Function CalculateIndicator(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                                ByVal fSense As Single, ByVal nATRPeriods As Integer, _
                                                ByVal oDP As CNSDPBase, _
                                                ByVal oIndicators As CIndicatorLibBase, _
                                                ByRef afIndicator() As Single) As Boolean

        ' Sized to the whole series and filled below by indWildersVolatility.
        Dim afATR(oDP.NumRec - 1) As Single

        ' The array is sized and zeroed before the data check, so callers get a full-length array
        ' of zeros even when this returns False. Bars before the loop start keep 0.
        ReDim afIndicator(oDP.NumRec - 1)

        ' is there enough data?
        If (nATRPeriods + 1) > (oDP.NumRec - 1) Then
            ' Needs NumRec >= nATRPeriods + 2. With 14 periods and 15 bars, 15 > 14 and this
            ' returns False; 16 bars pass.
            Return False
        End If

        Dim i As Integer
        Dim lEndRec As Integer

        ' o WILDERS VOLATILITY INDICATOR  ....
        If oIndicators.indWildersVolatility(0, oDP.NumRec, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), nATRPeriods, afATR) = False Then
            Return False
        End If

        ' ---------------------------------------------------------------------
        ' INDICATOR: Williams Pivot Points:
        Dim nHighLow As Integer
        Dim nP2 As Integer

        Dim bNonSeqHighLow As Boolean

        Dim fLastPivotValue As Single
        Dim nLastPivotBar As Integer

        Dim anHighLowBar() As Integer
        Dim afHighLowValue() As Single
        Dim anHighLowType() As Integer
        Dim afHighLowResult() As Single


        ' The state arrays get nP2 + 2 = 4 slots, indices 0 to 3. Slot nP2 (2) is read each bar to
        ' see whether a pivot exists.
        nP2 = 2
        ReDim anHighLowBar(nP2 + 1)
        ReDim afHighLowValue(nP2 + 1)
        ReDim anHighLowType(nP2 + 1)
        ReDim afHighLowResult(nP2 + 1)


        ' The initializer seeds the shared state that indWTPivots updates each bar: nHighLow, the
        ' last pivot value and bar, the four arrays and bNonSeqHighLow. The same variables must go
        ' to both calls, and this call takes nATRPeriods + 1 as its last argument.
        If oIndicators.indInitializeWTPivots(oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), _
                                nHighLow, fLastPivotValue, nLastPivotBar, anHighLowBar, afHighLowValue, _
                                anHighLowType, afHighLowResult, bNonSeqHighLow, _
                                nP2, nATRPeriods + 1) Then

            ' The loop starts at the larger of the bar and type values left in slot 0 after
            ' initialization.
            lEndRec = (Math.Max(anHighLowBar(0), anHighLowType(0)))

            For i = lEndRec To (nNumRec - 1)
                ' Each call advances the pivot state with this bar's high, low and close, plus the
                ' full close and ATR series. fSense is also passed in.
                oIndicators.indWTPivots(oDP.ArrHigh()(i), oDP.ArrLow()(i), oDP.ArrClose()(i), oDP.ArrClose(), i, _
                          nHighLow, fLastPivotValue, nLastPivotBar, anHighLowBar, afHighLowValue, _
                          anHighLowType, afHighLowResult, fSense, bNonSeqHighLow, afATR)

                ' A zero type or zero bar in slot 2 means no confirmed pivot yet, so the bar gets
                ' 0. Otherwise it gets the current nHighLow.
                If (anHighLowType(nP2) = 0) Or (anHighLowBar(nP2) = 0) Then
                    afIndicator(i) = 0
                Else
                    afIndicator(i) = nHighLow
                End If
            Next i
        Else
            ' On initialization failure afIndicator stays all zeros.
            Return False
        End If

        Return True


    End Function

End Class


Public Class CPivotTarget
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Pivot Target", "PivotTarget", "Dynamic profit targets from the average swing of the recent Williams pivots: the long target above and the short target below.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Index 3 is a Boolean flag held as a Single, with default 1 (on). Index 4 is the
        ' percentage, with default 100.
        InitializeParameters(5, New String() {"Pivot Sensitivity", "ATR Periods", "Pivot Count", "All Cycles", "Target Percentage"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat}, _
                             New Single() {2, 14, 3, 1, 100})
        InitializeDisplaySettings(2, New String() {"Long Target", "Short Target"})
    End Sub


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim bValidParameters As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' Parameter 3 is not tested, because any value is read as a Boolean through <> 0.
            If (Me.ParameterValue(0) > 0) And (Me.ParameterValue(1) > 0) And (Me.ParameterValue(2) > 0) And (Me.ParameterValue(4) > 0) Then
                bValidParameters = True
            Else
                sErrorDescription = "Parameter must be greater than zero."
                bValidParameters = False
            End If
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return bValidParameters
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                                ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim afLevel() As Single, afLevels() As Single
            Dim bOK As Boolean

            ' The parenthesized (False) passes a temporary, so the ByRef flag set by
            ' GetEntryFilterData is thrown away. afLevel gets the long array and afLevels the
            ' short one.
            bOK = GetEntryFilterData(oDP, oIndicators, afLevel, afLevels, (False))

            If bOK = True Then
                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afLevel, Me.manLineColor(0), Me.LineStyle(0), Me.LineWidth(0))
                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afLevels, Me.manLineColor(1), Me.LineStyle(1), Me.LineWidth(1))
            End If
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByRef afLongIndicator() As Single, _
                                ByRef afShortIndicator() As Single, _
                                ByRef bSeperateArrays As Boolean) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim fBaseOffset As Single, nPivotLookBack As Integer, nPivotLookAhead As Integer, _
                bMovingPull As Boolean, fPullOffsetPct As Single, bResult As Boolean

            fBaseOffset = ParameterValue(0)
            nPivotLookBack = ParameterValue(1)
            nPivotLookAhead = ParameterValue(2)
            ' Any nonzero value turns the flag on: 1 gives True and 0 gives False.
            bMovingPull = (ParameterValue(3) <> 0)
            fPullOffsetPct = ParameterValue(4)

            ' The seventh argument False selects the long side, and the call below passes True for
            ' the short side. Parameters go in by position.
            bResult = modPivotTarget.CalculatePivotTarget(fBaseOffset,
                                                         nPivotLookBack,
                                                         nPivotLookAhead,
                                                         bMovingPull,
                                                         fPullOffsetPct,
                                                         oDP,
                                                         (False),
                                                         afLongIndicator,
                                                         Nothing)
            ' VB And does not short-circuit, so the short array is computed even when the long one
            ' failed. The result is True only if both calls succeed. The arguments read the
            ' parameters directly but carry the same values as the locals above.
            bResult = bResult And (modPivotTarget.CalculatePivotTarget(ParameterValue(0),
                                                         ParameterValue(1),
                                                         ParameterValue(2),
                                                         ParameterValue(3) <> 0,
                                                         ParameterValue(4),
                                                         oDP, True, afShortIndicator, Nothing))

            ' The caller receives two distinct arrays, one for long and one for short.
            bSeperateArrays = True

            Return bResult
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
