' Computes one market-timing oscillator value for each bar and draws it between fixed lines at 0
' and 100. GetEntryFilterData builds a fuzzy-logic matrix from hard-coded coefficient, grid and
' output tables. It then derives eight inputs per bar from closes, highs, lows and library
' indicators, and turns the matrix result into an inverted, clamped whole-number score. Plot calls
' GetEntryFilterData and draws only the long array, because the short array holds the same values.
' The class keeps no fields of its own, and each call to GetEntryFilterData builds a new matrix
' from scratch.
Imports ZenveLor

Public Class CMarketIndicator
    Inherits CIndicatorBase

    ''' <summary>
    ''' Only the description, oscillator type and one display line are set up here, so
    ''' ArrLineColor(0), ArrLineStyle(0) and ArrLineWidth(0) are the only line settings that Plot
    ''' reads.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Market Timing Indicator", "MTI", "Scores each bar from 0 to 100 from eight price inputs through a fuzzy-logic consensus matrix.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeDisplaySettings(1, New String() {"Market Timing"})
    End Sub

    ' Params:
    '  0 = Scale
    '  1 = Type? (provisional eval)

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNSErrorDescription As String = String.Empty

        ' The Try returns True at once, so only a filtered exception can end this call
        ' differently; if one is caught, the function falls off the end and returns the default
        ' False.
        Try
            ' In the current iteration of the block, any scale is accepted.
            Return True

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Using NinjaTrader, a CTD-style NinjaScript error (access violation, stack overflow, etc) can occur and be reported directly into
            '  NinjaTrader.Log, but not to the NinjaScript Output window or through standard try/catches.

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNSErrorDescription, False)

            ' Then gracefully bomb out to prevent a NinjaTrader CTD.
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNSErrorDescription As String = String.Empty

        ' The four arrays are sized to NumRec here, but GetEntryFilterData re-dimensions both
        ' indicator arrays through ByRef before it fills them.
        Try
            Dim afLongMean(oDP.NumRec - 1) As Single                   ' The localized mean, used for normalization.
            Dim afShortMean(oDP.NumRec - 1) As Single
            Dim afLongIndicator(oDP.NumRec - 1) As Single              ' The smoothed longs
            Dim afShortIndicator(oDP.NumRec - 1) As Single             ' The smoothed shorts
            Dim bSeperateArrays As Boolean

            ' A False result means a library indicator call failed, so nothing is drawn and no
            ' scale is set.
            If GetEntryFilterData(oDP, oIndicators, afLongIndicator, afShortIndicator, bSeperateArrays) = False Then Exit Sub

            ' First set the top and bottom lines for the plot.
            For i As Integer = 0 To oDP.NumRec - 1
                ' Every bar gets the same band values, 0 and 100, which are the bounds that
                ' GetEntryFilterData clamps the score to.
                afLongMean(i) = 0
                afShortMean(i) = 100
            Next i

            ' Set a fixed scale for the indicator, used to align the indicator with the top and bottom lines.
            oPlot.PlotFullScaleAuto(afLongMean, afShortMean)

            ' Only the long series is plotted, because GetEntryFilterData writes the same inverted
            ' score into both arrays and reports this with bSeperateArrays = False.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLongIndicator, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), afLongMean, afShortMean)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Using NinjaTrader, a CTD-style NinjaScript error (access violation, stack overflow, etc) can occur and be reported directly into
            '  NinjaTrader.Log, but not to the NinjaScript Output window or through standard try/catches.

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNSErrorDescription, False)

            ' Then gracefully bomb out to prevent a NinjaTrader CTD.
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNSErrorDescription As String = String.Empty

        Try
            ' The eight inputs line up index by index with adRates, abUsedInputs, the rows of
            ' adCoef and adGrid, and the eight entries given to SetBinArray, so all of them must
            ' change together.
            Dim lNumInputs As Integer = 8
            Dim lNumRecords As Integer = oDP.NumRec
            Dim lStartPoint As Integer
            Dim lInputIdx As Integer
            Dim lAddIdx As Integer
            ' Scoring starts at this bar, which leaves enough history for the look-backs at
            ' lStartPoint - 2 and lStartPoint - 5. Bars before it keep the 0 that ReDim gives
            ' them.
            Dim lADX As Integer = 28
            Dim adClose() As Single = oDP.ArrClose
            Dim adLow() As Single = oDP.ArrLow
            Dim adHigh() As Single = oDP.ArrHigh
            Dim afLowestLow() As Single
            Dim afHighestHigh() As Single
            Dim afRSI() As Single
            Dim adxCCIShort() As Single
            Dim adxCCILong() As Single
            Dim adxOF As Single()
            Dim adxOfSig() As Single

            ' Values for FuzzyLogicEngine.
            Dim adRates(lNumInputs - 1) As Single         ' Current input rate.
            Dim abUsedInputs(lNumInputs - 1) As Boolean  ' Default mean we use everything.
            Dim oMatrix As New VTConsensusMatrixSolver110.CMatrix
            Dim dScore As Single
            Dim dInverted As Single

            ' Will hold our values.
            Dim adCoef(,) As Single

            ' Size is number of inputs by number of cutoffs.
            ReDim adCoef(lNumInputs - 1, 9)

            ' One row per input, one column per bin.
            adCoef(0, 0) = 0.7935564 : adCoef(0, 1) = -0.05889709 : adCoef(0, 2) = 0.685809 : adCoef(0, 3) = 0.05701638 : adCoef(0, 4) = 0.3431582 : adCoef(0, 5) = 0.3837809 : adCoef(0, 6) = -0.1436638 : adCoef(0, 7) = -0.1036473 : adCoef(0, 8) = -0.09293191 : adCoef(0, 9) = 0.01983061
            ' Each row holds ten coefficients, one for each of the ten bins that oMatrix.NumBins
            ' is set to below.
            adCoef(1, 0) = 0.8138998 : adCoef(1, 1) = 0.804868 : adCoef(1, 2) = 0.8026255 : adCoef(1, 3) = -0.1419727 : adCoef(1, 4) = 0.747907 : adCoef(1, 5) = -0.1347303 : adCoef(1, 6) = -0.1484443 : adCoef(1, 7) = 0.3628368 : adCoef(1, 8) = -0.1042264 : adCoef(1, 9) = 0.4058361
            adCoef(2, 0) = 0.8052261 : adCoef(2, 1) = 0.7210492 : adCoef(2, 2) = 0.03313589 : adCoef(2, 3) = 0.8066458 : adCoef(2, 4) = 0.7744941 : adCoef(2, 5) = -0.1086249 : adCoef(2, 6) = -0.150689 : adCoef(2, 7) = -0.05343249 : adCoef(2, 8) = -0.1497241 : adCoef(2, 9) = -0.1390091
            adCoef(3, 0) = 0.03162294 : adCoef(3, 1) = 0.7873225 : adCoef(3, 2) = 0.7737982 : adCoef(3, 3) = -0.155553 : adCoef(3, 4) = 0.03332206 : adCoef(3, 5) = -0.1359539 : adCoef(3, 6) = 0.01680605 : adCoef(3, 7) = 0.4570698 : adCoef(3, 8) = -0.1231116 : adCoef(3, 9) = 0.7838266
            adCoef(4, 0) = 0.8050982 : adCoef(4, 1) = 0.7979046 : adCoef(4, 2) = 0.7968884 : adCoef(4, 3) = 0.8165172 : adCoef(4, 4) = -0.1477636 : adCoef(4, 5) = 0.764264 : adCoef(4, 6) = 0.7955173 : adCoef(4, 7) = -0.0920353 : adCoef(4, 8) = -0.109152 : adCoef(4, 9) = -0.1438345
            adCoef(5, 0) = 0.8070485 : adCoef(5, 1) = 0.3518265 : adCoef(5, 2) = -0.1224474 : adCoef(5, 3) = 0.8024273 : adCoef(5, 4) = 0.3385389 : adCoef(5, 5) = -0.02945151 : adCoef(5, 6) = -0.1353302 : adCoef(5, 7) = -0.1429556 : adCoef(5, 8) = -0.1400999 : adCoef(5, 9) = 0.8082985
            adCoef(6, 0) = 0.7900951 : adCoef(6, 1) = 0.8154376 : adCoef(6, 2) = -0.1010897 : adCoef(6, 3) = 0.4545998 : adCoef(6, 4) = -0.1284423 : adCoef(6, 5) = -0.1558694 : adCoef(6, 6) = -0.106243 : adCoef(6, 7) = 0.08902727 : adCoef(6, 8) = 0.8035062 : adCoef(6, 9) = -0.141376
            adCoef(7, 0) = 0.8072966 : adCoef(7, 1) = 0.7825941 : adCoef(7, 2) = 0.3237031 : adCoef(7, 3) = 0.1866347 : adCoef(7, 4) = 0.1582296 : adCoef(7, 5) = -0.1486785 : adCoef(7, 6) = -0.1503229 : adCoef(7, 7) = -0.1493671 : adCoef(7, 8) = -0.1502376 : adCoef(7, 9) = -0.121577

            ' Creates grid values.
            Dim adGrid(,) As Single
            ' There are nine columns here against ten in adCoef, and the loop below writes a grid
            ' value only for bin indexes 0 to 8; writing index 9 would run past this array.
            ReDim adGrid(7, 8)

            ' Automatically created table.
            adGrid(0, 0) = 0.9839849 : adGrid(0, 1) = 0.9913257 : adGrid(0, 2) = 0.9951516 : adGrid(0, 3) = 0.9982182 : adGrid(0, 4) = 1.001 : adGrid(0, 5) = 1.003734 : adGrid(0, 6) = 1.00664 : adGrid(0, 7) = 1.010403 : adGrid(0, 8) = 1.01615
            ' Within each row the values rise from column 0 to column 8, so every input has an
            ' ascending set of nine grid values.
            adGrid(1, 0) = 0.9761327 : adGrid(1, 1) = 0.9864274 : adGrid(1, 2) = 0.9930962 : adGrid(1, 3) = 0.9983428 : adGrid(1, 4) = 1.002671 : adGrid(1, 5) = 1.007043 : adGrid(1, 6) = 1.011558 : adGrid(1, 7) = 1.016782 : adGrid(1, 8) = 1.025752
            adGrid(2, 0) = 0.09707997 : adGrid(2, 1) = 0.233242 : adGrid(2, 2) = 0.3547903 : adGrid(2, 3) = 0.4812651 : adGrid(2, 4) = 0.6214424 : adGrid(2, 5) = 0.735014 : adGrid(2, 6) = 0.8310955 : adGrid(2, 7) = 0.9055023 : adGrid(2, 8) = 0.9734014
            adGrid(3, 0) = 39.47427 : adGrid(3, 1) = 44.19594 : adGrid(3, 2) = 47.68388 : adGrid(3, 3) = 50.58823 : adGrid(3, 4) = 53.60634 : adGrid(3, 5) = 56.65902 : adGrid(3, 6) = 60.07364 : adGrid(3, 7) = 63.68495 : adGrid(3, 8) = 68.51382
            adGrid(4, 0) = -128.7819 : adGrid(4, 1) = -83.61584 : adGrid(4, 2) = -42.99974 : adGrid(4, 3) = -1.854545 : adGrid(4, 4) = 36.49612 : adGrid(4, 5) = 66.11611 : adGrid(4, 6) = 89.88721 : adGrid(4, 7) = 113.6345 : adGrid(4, 8) = 142.7733
            adGrid(5, 0) = -130.3652 : adGrid(5, 1) = -79.48086 : adGrid(5, 2) = -36.70424 : adGrid(5, 3) = 8.018982 : adGrid(5, 4) = 45.63736 : adGrid(5, 5) = 73.80646 : adGrid(5, 6) = 96.6611 : adGrid(5, 7) = 120.5449 : adGrid(5, 8) = 150.45
            adGrid(6, 0) = 0.06438769 : adGrid(6, 1) = 0.1771342 : adGrid(6, 2) = 0.301416 : adGrid(6, 3) = 0.425321 : adGrid(6, 4) = 0.567593 : adGrid(6, 5) = 0.7112246 : adGrid(6, 6) = 0.8273767 : adGrid(6, 7) = 0.9244358 : adGrid(6, 8) = 0.995931
            adGrid(7, 0) = -1.820803 : adGrid(7, 1) = -1.097178 : adGrid(7, 2) = -0.6728915 : adGrid(7, 3) = -0.3202168 : adGrid(7, 4) = -0.0258508 : adGrid(7, 5) = 0.3032148 : adGrid(7, 6) = 0.6466949 : adGrid(7, 7) = 1.094956 : adGrid(7, 8) = 1.771887

            Dim adOutputGrid() As Single

            ' Create our output z grid.
            ReDim adOutputGrid(100)
            ' The 101 entries at indexes 0 to 100 rise in equal steps, and all of them are passed
            ' to SetOutputGridValue by the loop that follows.
            adOutputGrid(0) = -0.1590222 : adOutputGrid(1) = -0.149231 : adOutputGrid(2) = -0.1394399 : adOutputGrid(3) = -0.1296488 : adOutputGrid(4) = -0.1198577 : adOutputGrid(5) = -0.1100666 : adOutputGrid(6) = -0.1002755 : adOutputGrid(7) = -0.09048435 : adOutputGrid(8) = -0.08069323 : adOutputGrid(9) = -0.07090212 : adOutputGrid(10) = -0.061111 : adOutputGrid(11) = -0.05131989 : adOutputGrid(12) = -0.04152877 : adOutputGrid(13) = -0.03173766 : adOutputGrid(14) = -0.02194654 : adOutputGrid(15) = -0.01215543 : adOutputGrid(16) = -0.002364314 : adOutputGrid(17) = 0.007426801 : adOutputGrid(18) = 0.01721792 : adOutputGrid(19) = 0.02700903 : adOutputGrid(20) = 0.03680015 : adOutputGrid(21) = 0.04659126 : adOutputGrid(22) = 0.05638238 : adOutputGrid(23) = 0.06617349 : adOutputGrid(24) = 0.07596461 : adOutputGrid(25) = 0.08575572 : adOutputGrid(26) = 0.09554683 : adOutputGrid(27) = 0.1053379 : adOutputGrid(28) = 0.1151291 : adOutputGrid(29) = 0.1249202 : adOutputGrid(30) = 0.1347113 : adOutputGrid(31) = 0.1445024 : adOutputGrid(32) = 0.1542935 : adOutputGrid(33) = 0.1640846 : adOutputGrid(34) = 0.1738757 : adOutputGrid(35) = 0.1836669 : adOutputGrid(36) = 0.193458 : adOutputGrid(37) = 0.2032491 : adOutputGrid(38) = 0.2130402 : adOutputGrid(39) = 0.2228313 : adOutputGrid(40) = 0.2326224 : adOutputGrid(41) = 0.2424136 : adOutputGrid(42) = 0.2522047 : adOutputGrid(43) = 0.2619958 : adOutputGrid(44) = 0.2717869 : adOutputGrid(45) = 0.281578 : adOutputGrid(46) = 0.2913691 : adOutputGrid(47) = 0.3011602 : adOutputGrid(48) = 0.3109514 : adOutputGrid(49) = 0.3207425 : adOutputGrid(50) = 0.3305336 : adOutputGrid(51) = 0.3403247 : adOutputGrid(52) = 0.3501158 : adOutputGrid(53) = 0.3599069 : adOutputGrid(54) = 0.369698 : adOutputGrid(55) = 0.3794892 : adOutputGrid(56) = 0.3892803 : adOutputGrid(57) = 0.3990714 : adOutputGrid(58) = 0.4088625 : adOutputGrid(59) = 0.4186536 : adOutputGrid(60) = 0.4284447 : adOutputGrid(61) = 0.4382358 : adOutputGrid(62) = 0.448027 : adOutputGrid(63) = 0.4578181 : adOutputGrid(64) = 0.4676092 : adOutputGrid(65) = 0.4774003 : adOutputGrid(66) = 0.4871914 : adOutputGrid(67) = 0.4969825 : adOutputGrid(68) = 0.5067737 : adOutputGrid(69) = 0.5165648 : adOutputGrid(70) = 0.5263559 : adOutputGrid(71) = 0.536147 : adOutputGrid(72) = 0.5459381 : adOutputGrid(73) = 0.5557292 : adOutputGrid(74) = 0.5655203 : adOutputGrid(75) = 0.5753115 : adOutputGrid(76) = 0.5851026 : adOutputGrid(77) = 0.5948937 : adOutputGrid(78) = 0.6046848 : adOutputGrid(79) = 0.6144759 : adOutputGrid(80) = 0.624267 : adOutputGrid(81) = 0.6340582 : adOutputGrid(82) = 0.6438493 : adOutputGrid(83) = 0.6536404 : adOutputGrid(84) = 0.6634315 : adOutputGrid(85) = 0.6732226 : adOutputGrid(86) = 0.6830137 : adOutputGrid(87) = 0.6928049 : adOutputGrid(88) = 0.7025959 : adOutputGrid(89) = 0.7123871 : adOutputGrid(90) = 0.7221782 : adOutputGrid(91) = 0.7319693 : adOutputGrid(92) = 0.7417604 : adOutputGrid(93) = 0.7515515 : adOutputGrid(94) = 0.7613426 : adOutputGrid(95) = 0.7711338 : adOutputGrid(96) = 0.7809249 : adOutputGrid(97) = 0.790716 : adOutputGrid(98) = 0.8005071 : adOutputGrid(99) = 0.8102982 : adOutputGrid(100) = 0.8200893

            ' The loops below use oMatrix.NumBins as their bound, so these properties are assigned
            ' before ResetMatrixDimension and before any coefficient or grid value is written.
            oMatrix.Inputs = lNumInputs
            oMatrix.NumBins = 10
            oMatrix.Global = True

            oMatrix.ResetMatrixDimension()
            For lInputIdx = 0 To lNumInputs - 1
                ' Coefficients are written for all ten bins, and grid values only for the first
                ' nine.
                For lAddIdx = 0 To oMatrix.NumBins - 1
                    oMatrix.SetCoefficient(lInputIdx, lAddIdx, adCoef(lInputIdx, lAddIdx))

                    ' We don't need the last column.
                    If lAddIdx < oMatrix.NumBins - 1 Then _
                        oMatrix.SetGridValue(lInputIdx, lAddIdx, adGrid(lInputIdx, lAddIdx))
                Next lAddIdx
            Next lInputIdx

            ' UBound gives 100 here, so exactly 101 output grid values are passed, one per entry
            ' of adOutputGrid.
            For lAddIdx = 0 To UBound(adOutputGrid)
                oMatrix.SetOutputGridValue(lAddIdx, adOutputGrid(lAddIdx))
            Next lAddIdx

            ' Use "3" traditional.
            oMatrix.SetBinArray(New Integer() {3, 3, 3, 3, 3, 3, 3, 3})

            ' We get the lowest low and highest high for sake of normalization.
            If oIndicators.indLowestLow(0, lNumRecords, adLow, 5, afLowestLow) = False Then Return False
            ' Each library call that returns False stops the method before the ReDim of the
            ' indicator arrays, so the caller's arrays are left exactly as they were passed in.
            If oIndicators.indHighestHigh(0, lNumRecords, adHigh, 5, afHighestHigh) = False Then Return False

            ' Get our RSI.
            If oIndicators.indRelStrengthIndex(0, lNumRecords, adClose, 28, afRSI) = False Then Return False

            ' Two CCI series are built, one with period 14 and one with period 28. They become
            ' inputs 4 and 5.
            If oIndicators.indCCI(0, lNumRecords, adHigh, adLow, adClose, 14, adxCCIShort) = False Then Return False
            If oIndicators.indCCI(0, lNumRecords, adHigh, adLow, adClose, 28, adxCCILong) = False Then Return False

            ' Get our forecast oscillator.
            If oIndicators.indForecastOscillator(0, lNumRecords - 1, 14, 3, adClose, adxOF, adxOfSig) = False Then Return False

            ' Initialize.
            ReDim afLongIndicator(oDP.NumRec - 1)
            ' Every element starts at 0, so any bar that is skipped below, or that comes before
            ' lADX, reads as 0 in the output.
            ReDim afShortIndicator(oDP.NumRec - 1)

            ' We now start our roll with price action.
            For lInputIdx = 0 To lNumInputs - 1
                ' All eight inputs take part in RunFuzzyLogic for every bar.
                abUsedInputs(lInputIdx) = True
            Next lInputIdx

            ' If NumRec is 28 or less, this loop never runs; the method then returns True with
            ' both arrays all zero.
            For lStartPoint = lADX To lNumRecords - 1
                ' These checks keep every division below away from a zero or negative denominator.
                ' A bar that fails any of them is skipped and keeps its 0.
                If adClose(lStartPoint - 2) > 0 AndAlso adClose(lStartPoint - 5) > 0 AndAlso (afHighestHigh(lStartPoint) > afLowestLow(lStartPoint) AndAlso adHigh(lStartPoint) > adLow(lStartPoint)) Then
                    ' For example, a close of 102 against 100 two bars earlier gives a rate of
                    ' 1.02, and against 98 five bars earlier gives about 1.041.
                    adRates(0) = adClose(lStartPoint) / adClose(lStartPoint - 2)
                    adRates(1) = adClose(lStartPoint) / adClose(lStartPoint - 5)

                    ' Normalize this.
                    adRates(2) = (adClose(lStartPoint) - afLowestLow(lStartPoint)) / (afHighestHigh(lStartPoint) - afLowestLow(lStartPoint))

                    ' Create our rates.
                    adRates(3) = afRSI(lStartPoint)
                    ' The RSI and CCI values are passed in raw, unlike inputs 0, 1, 2 and 6, which
                    ' are ratios.
                    adRates(4) = adxCCIShort(lStartPoint)
                    adRates(5) = adxCCILong(lStartPoint)
                    ' This is where the close sits within the bar's own range. For example, high
                    ' 106, low 104 and close 105 give (105 - 104) / (106 - 104) = 0.5; input 2
                    ' does the same against the lowest low and highest high.
                    adRates(6) = (adClose(lStartPoint) - adLow(lStartPoint)) / (adHigh(lStartPoint) - adLow(lStartPoint))
                    adRates(7) = adxOF(lStartPoint)

                    ' RescaleScore is applied to the raw fuzzy-logic output, and the result is
                    ' then limited to 0 to 100 below.
                    dScore = oMatrix.RescaleScore(oMatrix.RunFuzzyLogic(adRates, abUsedInputs))

                    ' A NaN score becomes 0, so after inversion that bar shows 100.
                    If Single.IsNaN(dScore) Then
                        dScore = 0
                    Else
                        ' For example, a rescaled 112.3 becomes 100 and a rescaled -4 becomes 0.
                        dScore = Math.Max(0, Math.Min(100, dScore))
                    End If

                    ' The plotted value runs opposite to the score. For example, a score of 37.6
                    ' gives 62.4.
                    dInverted = 100 - dScore
                    ' CShort rounds to the nearest whole number, sending halves to the even
                    ' neighbour. So 62.4 is stored as 62 and 62.5 also as 62, even though the
                    ' array is Single.
                    afLongIndicator(lStartPoint) = CShort(dInverted)
                    afShortIndicator(lStartPoint) = CShort(dInverted)
                End If
            Next lStartPoint

            oMatrix = Nothing

            ' This tells callers that the long and short arrays carry one shared series rather
            ' than separate signals.
            bSeperateArrays = False
            Return True

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Using NinjaTrader, a CTD-style NinjaScript error (access violation, stack overflow, etc) can occur and be reported directly into
            '  NinjaTrader.Log, but not to the NinjaScript Output window or through standard try/catches.

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNSErrorDescription, False)

            ' Then gracefully bomb out to prevent a NinjaTrader CTD.
        End Try
    End Function

End Class
