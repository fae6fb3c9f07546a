' Turns a pattern detector's results into trading signals, plot shapes and per-bar measurements.
' RunSignals gets patterns for a record range and loads their strengths. It filters them through
' IsSignal and adds at most one buy or sell per completing bar, returning the patterns that
' signalled. PlotSignals takes that array, redraws each pattern and then draws the signals, so it
' must follow RunSignals on the same signals object. RunSystemMeasurements calls the detector on
' its own and maps one measurement onto completing bars.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VTPatternEngine110.CPatternPlotManager
Imports VTPatternEngine110.CPatternUtils
Imports VTPatternEngine110.modMain
Imports ZenveLor.modConstants
Imports ZenveLor.modMain

Module modPatternSystemUtils

    Public Function RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByRef oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal oPattern As CPatternBase, ByVal nPatternPower As enuPatternPower, ByVal nMinLength As Integer, ByVal nMaxLength As Integer) As CPatternBase.TypePatternResult()

        ' The short overload applies no pattern-code filter (empty code) and uses the enuPTPattern
        ' term.
        Return RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oPlot, bPlot, oPattern, nPatternPower, nMinLength, nMaxLength, "", enuPatternTerm.enuPTPattern)

    End Function

    Public Function RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByRef oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal oPattern As CPatternBase, ByVal nPatternPower As enuPatternPower, ByVal nMinLength As Integer, ByVal nMaxLength As Integer, ByVal sPatternCode As String, ByVal nTerm As enuPatternTerm) As CPatternBase.TypePatternResult()

        'find pattern and plot or just find for signals to add to trader

        Dim atPatternResults() As CPatternBase.TypePatternResult = Nothing
        Dim atTempResults() As CPatternBase.TypePatternResult
        atTempResults = Nothing
        Dim nSignal As enuSignals
        Dim nSigRet As Integer
        Dim i As Integer
        Dim iRtn As Integer
        Dim bRetVal As Boolean
        '-2 is initial value so if more than one pattern ends on same
        '0, it doesn't miss a later signal
        Dim LastSignalIndex As Integer = -2
        Dim nEndIndex As Integer

        '''test for signals
        atPatternResults = oPattern.FindPatterns(oDP, oIndicators, atPatternResults, nStartRec, nEndRec)

        If atPatternResults Is Nothing Then
            Return Nothing
        End If

        'load the strengths
        goPatternMgr.LoadSystemStrengths(oPattern, atPatternResults)

        nSigRet = 0

        'go through patterns to determine signals
        'signals are issued on pattern completion,
        For i = 0 To UBound(atPatternResults)

            ' nStartRec is overwritten with the pattern's own first record. The range check below
            ' therefore tests the completing bar against the pattern start and nEndRec.
            nStartRec = oDP.FindRecordByDate(atPatternResults(i).dStartDate)
            nEndIndex = oDP.FindRecordByDate(atPatternResults(i).dEndDate)

            If IsSignal(nStartRec, nEndIndex, nMinLength, nMaxLength, nPatternPower, atPatternResults(i), oPattern, sPatternCode, nTerm) Then
                ' Direction alone picks the side: enuLong gives a buy, anything else a sell.
                nSignal = IIf(atPatternResults(i).nDirection = CPatternBase.enuSignalSign.enuLong, enuSignals.enuBuy, enuSignals.enuSell)
                ''add signals
                If (nEndIndex >= nStartRec And nEndIndex <= nEndRec) And nEndIndex <> -1 And nEndIndex <> LastSignalIndex Then
                    LastSignalIndex = nEndIndex
                    'now adjust for trend
                    If nSignal = enuSignals.enuBuy Then
                        oSignals.AddSignalToPlot(nSignal, nEndIndex, oDP.Close(nEndIndex), enuPCDChartZone.enuPCDPriceZone)
                        ReDim Preserve atTempResults(nSigRet)
                        atTempResults(nSigRet) = atPatternResults(i)
                        nSigRet = nSigRet + 1
                    Else

                        '''See if its part of multiple patterns that end at the same date and find the most recent signal pattern
                        bRetVal = False
                        ' Patterns right after i that end on the same bar are scanned, and the
                        ' first one that is long and passes IsSignal turns the sell into a buy.
                        ' The scan stops at the first pattern ending elsewhere, so it depends on
                        ' equal end dates being adjacent in the array.
                        iRtn = i + 1
                        Do While iRtn <= UBound(atPatternResults) AndAlso oDP.FindRecordByDate(atPatternResults(iRtn).dEndDate) = nEndIndex
                            nStartRec = oDP.FindRecordByDate(atPatternResults(iRtn).dStartDate)
                            If atPatternResults(iRtn).nDirection = CPatternBase.enuSignalSign.enuLong And IsSignal(nStartRec, nEndIndex, nMinLength, nMaxLength, nPatternPower, atPatternResults(iRtn), oPattern, sPatternCode, nTerm) Then
                                bRetVal = True
                                Exit Do
                            Else
                                iRtn = iRtn + 1
                                bRetVal = False
                            End If
                        Loop

                        If bRetVal Then
                            nSignal = IIf(atPatternResults(iRtn).nDirection = CPatternBase.enuSignalSign.enuLong, enuSignals.enuBuy, enuSignals.enuSell)
                        End If

                        oSignals.AddSignalToPlot(nSignal, nEndIndex, oDP.Close(nEndIndex), enuPCDChartZone.enuPCDPriceZone)
                        ReDim Preserve atTempResults(nSigRet)
                        ' The stored result is pattern i even when the signal was switched to a
                        ' later long pattern's buy.
                        atTempResults(nSigRet) = atPatternResults(i)
                        nSigRet = nSigRet + 1
                    End If
                End If

            End If
        Next

        ' Nothing when no pattern qualified; PlotSignals then has nothing to draw.
        RunSignals = atTempResults

    End Function

    Private Function IsSignal(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nMinLength As Integer, ByVal nMaxlength As Integer, ByVal nPatternPower As enuPatternPower, ByVal tPattern As CPatternBase.TypePatternResult, ByVal oPattern As CPatternBase, ByVal sPatternCode As String, ByVal nTerm As enuPatternTerm) As Boolean

        ' Length counts bar steps, not bars. A three-candle pattern on records 10 to 12 has length
        ' 2, inside the 0 to 250 window the systems pass.
        Dim nPatternLength As Integer = nEndRec - nStartRec
        Dim bWithinLength As Boolean
        Dim bHasPatternCode As Boolean
        Dim bWithinTerm As Boolean

        bWithinLength = (nPatternLength >= nMinLength And nPatternLength <= nMaxlength)

        'if no pattern code is supplied, don't check for it
        bHasPatternCode = (sPatternCode.Length = 0) OrElse String.Compare(oPattern.GetPatternCodeFromKey(tPattern.sPatternKey), sPatternCode, True) = 0

        ' WithinTerm gets the same bar span as the length check.
        bWithinTerm = WithinTerm(nEndRec - nStartRec, nTerm)

        ' Every test must hold: length in range, a confirmed pattern, strength at least
        ' nPatternPower, a case-insensitive code match when a code is given, and the term check.
        Return ((bWithinLength AndAlso tPattern.nType = CPatternBase.enuPatternType.enuPatternConfirm AndAlso tPattern.nStrength >= nPatternPower) AndAlso bHasPatternCode AndAlso bWithinTerm)

    End Function

    Public Function RunSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPattern As CPatternBase, ByVal nIndex As Integer) As Single()

        Dim i As Integer
        Dim atPatternResults() As CPatternBase.TypePatternResult = Nothing
        Dim nSignal As enuSignals
        Dim aMeasurement() As Single

        atPatternResults = oPattern.FindPatterns(oDP, oIndicators, atPatternResults, nStartRec, nEndRec)

        ' Holds indices 0 to nEndRec + 1, one past the requested end. For nEndRec = 99 that is 101
        ' zeros, and bars with no completing pattern stay 0.
        ReDim Preserve aMeasurement(nEndRec + 1)

        If Not IsNothing(atPatternResults) Then
            'go through patterns for signals
            For i = 0 To UBound(atPatternResults)

                nSignal = IIf(atPatternResults(i).nDirection = CPatternBase.enuSignalSign.enuLong, enuSignals.enuBuy, enuSignals.enuSell)

                'see if measured move breaks
                Dim nBreak As Integer = oDP.FindRecordByDate(atPatternResults(i).dEndDate)
                If nBreak <= nEndRec + 1 Then
                    ' When several patterns complete on the same bar, the later one in the array
                    ' overwrites the earlier value.
                    aMeasurement(nBreak) = atPatternResults(i).afMeasurements(nIndex)
                End If
            Next

        End If

        Return aMeasurement

    End Function

    Public Sub PlotSignals(ByVal atResults() As CPatternBase.TypePatternResult, ByVal oDP As CNSDPBase, ByRef oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal oPattern As CPatternBase)

        ' Both guards let callers pass RunSignals' result directly, including Nothing.
        If oPlot Is Nothing Then Exit Sub

        If atResults Is Nothing Then Exit Sub

        'redraw patterns
        For i As Integer = 0 To UBound(atResults) Step 1

            Dim nStartRec As Integer = oDP.FindRecordByDate(atResults(i).dStartDate)
            Dim nEndRec As Integer = oDP.FindRecordByDate(atResults(i).dEndDate)

            ' Patterns whose start or end date has no record (negative index) are skipped rather
            ' than drawn.
            If nStartRec >= 0 AndAlso nEndRec >= 0 Then oPattern.PlotSpecificPattern(oDP, oIndicators, oPlot, atResults(i), nStartRec, nEndRec)

        Next i

        'plot signals
        With CType(oPlot, CSystemPlotExBase)
            ' Signals are drawn once, after every pattern, from the signals object that RunSignals
            ' filled.
            .PlotPriceSignals(oSignals)
        End With

    End Sub


End Module
