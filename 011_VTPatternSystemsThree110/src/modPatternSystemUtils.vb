Imports VTPatternEngine110
Imports ZenveLor
Imports VTPatternsThree110


''' <summary>
''' Shared routines that turn pattern results into signals, plots and per-bar measurements.
''' </summary>
Public Module modPatternSystemUtils

    ''' <summary>
    ''' Convenience overload with no pattern-code filter and every term allowed (empty code, all
    ''' three terms); without lengths, no length filter either.
    ''' </summary>
    Public Function RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, _
                            ByRef oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, _
                            ByVal oPattern As CPatternBase, ByVal nPatternPower As enuPatternPower, _
                            Optional ByVal nMinLength As Integer = 0, Optional ByVal nMaxLength As Integer = Integer.MaxValue) As CPatternBase.TypePatternResult()
        Return RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oPlot, bPlot, oPattern,
                          nPatternPower, nMinLength, nMaxLength, "", CPatternPlotManager.enuPatternTerm.enuPatternTermSML)
    End Function

    ''' <summary>
    ''' Adds signals to oSignals and returns only the results that produced one, in the order found.
    ''' Returns Nothing when FindPatterns finds nothing or no result qualifies.
    ''' </summary>
    Public Function RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, _
                            ByRef oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, _
                            ByVal oPattern As CPatternBase, ByVal nPatternPower As enuPatternPower, _
                            ByVal nMinLength As Integer, ByVal nMaxLength As Integer,
                            ByVal sPatternCode As String, Optional ByVal nTerm As CPatternPlotManager.enuPatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermSML) As CPatternBase.TypePatternResult()
        '=============================================================================
        'for some patterns, the start record can be the same as the end record
        'these patterns will skip subsequent processing, so we need to check for
        'that and if the result start rec is equal to the result end rec and the start
        'rec from the previous pattern is equal to the result end rec of the current pattern
        'we should SKIP ADDING THE SIGNAL 
        'process table
        '             pattern start rec    result start       result end rec
        '             IBB (other LT patts)   rec                   signal rec???
        'keep a variable of the prior signal result record and check
        'if it is equal to the result start rec and don't make a signal
        'if it is
        Dim tResults() As CPatternBase.TypePatternResult = Nothing
        Dim bSignal As Boolean
        Dim lBarCount As Integer
        ' Starts at -2 so it can never equal a real record or the -1 that is rejected below.
        Dim lSignalRecLast As Integer = -2 'no day -1 records
        Dim lNewSignalCtr As Integer
        Dim lNewEndRec As Integer
        Dim oResults() As CPatternBase.TypePatternResult = Nothing

        'find the patterns
        tResults = oPattern.FindPatterns(oDP, oIndicators, tResults, nStartRec, nEndRec)

        ' Exiting here returns Nothing, and no signals are added.
        If tResults Is Nothing Then
            Exit Function
        End If

        'load the strengths
        goPatternMgr.LoadSystemStrengths(oPattern, tResults)

        'now create the signals from the pattern results
        For lBarCount = 0 To UBound(tResults)
            ' nStartRec is reassigned for each pattern. From here on it holds that pattern's start
            ' record, not the caller's start, including in the range check below.
            nStartRec = oDP.FindRecordByDate(tResults(lBarCount).dStartDate)
            lNewEndRec = oDP.FindRecordByDate(tResults(lBarCount).dEndDate)

            'pattern recognized, now what is the signal rec, long or short
            If IsSignal(nStartRec, lNewEndRec, nMinLength, nMaxLength, nPatternPower, _
                        tResults(lBarCount), oPattern, sPatternCode, nTerm) Then

                Dim nSignal As enuSignals

                ' Any direction other than long becomes a sell.
                nSignal = IIf(tResults(lBarCount).nDirection = CPatternBase.enuSignalSign.enuLong, _
                        enuSignals.enuSignalsLong, enuSignals.enuSignalsShort)

                'add a signal only if the signal is within range
                If lNewEndRec >= nStartRec And lNewEndRec <= nEndRec AndAlso _
                    ((lNewEndRec <> -1) And (lNewEndRec <> lSignalRecLast)) Then
                    ' Only the first qualifying result for each end record makes a signal. For
                    ' example, results ending at records 40, 40 and 41 give signals at 40 and 41
                    ' only.
                    lSignalRecLast = lNewEndRec

                    ' A buy is added at the close of its end record straight away.
                    If nSignal = enuSignals.enuSignalsLong Then
                        'if this is a long pattern, add the signal right away
                        'note that if we find sell signals occuring AFTER a
                        'a buy signal at the same time, we do nothing
                        oSignals.AddSignalToPlot(nSignal, lNewEndRec, _
                                                  oDP.Close(lNewEndRec), enuPCDChartZone.enuChartZonePricePlot)

                        'save the pattern results
                        ReDim Preserve oResults(lNewSignalCtr)
                        oResults(lNewSignalCtr) = tResults(lBarCount)
                        lNewSignalCtr = lNewSignalCtr + 1

                    Else
                        'if the prior pattern is a buy and the current rec
                        'is the same, do nothing.
                        'process only if we are only processing sell signals
                        bSignal = False

                        'check to see if there is a buy signal occuring at the same rec
                        Dim y As Integer = lBarCount + 1
                        ' Looks ahead through the results that end on the same record. If one of
                        ' them is a qualifying buy, the signal here is turned into a buy.
                        Do While y <= UBound(tResults) AndAlso oDP.FindRecordByDate(tResults(y).dEndDate) = lNewEndRec
                            'get new start rec
                            nStartRec = oDP.FindRecordByDate(tResults(y).dStartDate)
                            If tResults(y).nDirection = CPatternBase.enuSignalSign.enuLong And _
                                IsSignal(nStartRec, lNewEndRec, nMinLength, nMaxLength, nPatternPower, _
                                        tResults(y), oPattern, sPatternCode, nTerm) Then
                                bSignal = True
                                Exit Do
                            End If
                            y += 1

                            'get start rec of new pattern
                            If y <= UBound(tResults) Then nStartRec = oDP.FindRecordByDate(tResults(y).dStartDate)
                            bSignal = False

                        Loop

                        If bSignal Then
                            ' bSignal is True only when the loop exited on a qualifying buy, so y
                            ' still points at that buy.
                            nSignal = IIf(tResults(y).nDirection = CPatternBase.enuSignalSign.enuLong, _
                                            enuSignals.enuSignalsLong, enuSignals.enuSignalsShort)
                        End If

                        oSignals.AddSignalToPlot(nSignal, lNewEndRec, _
                                                oDP.Close(lNewEndRec), enuPCDChartZone.enuChartZonePricePlot)

                        'save the pattern results
                        ReDim Preserve oResults(lNewSignalCtr)
                        ' The stored result is always tResults(lBarCount), even when the signal
                        ' was switched to the later buy.
                        oResults(lNewSignalCtr) = tResults(lBarCount)
                        lNewSignalCtr = lNewSignalCtr + 1
                    End If

                End If
            End If
        Next lBarCount

        Return oResults

    End Function

    ''' <summary>
    ''' True only when every test passes: length within nMinLength to nMaxlength inclusive, a formed
    ''' (confirmed) pattern, strength at least nPatternPower, matching code if one is given, and a length
    ''' that fits nTerm.
    ''' </summary>
    Private Function IsSignal(ByVal nStartRec As Integer, ByVal nEndRec As Integer,
                              ByVal nMinLength As Integer, ByVal nMaxlength As Integer,
                            ByVal nPatternPower As enuPatternPower, ByVal tPattern As CPatternBase.TypePatternResult,
                            ByVal oPattern As CPatternBase, ByVal sPatternCode As String,
                              ByVal nTerm As CPatternPlotManager.enuPatternTerm) As Boolean

        '***************************************************
        'copied from CPattern.vb
        '******************************************************

        Dim bWithinLengthRange As Boolean
        Dim bStrength As Boolean
        Dim nLength As Integer
        Dim bWithinTerm As Boolean

        ' Difference of record indices, so a pattern starting and ending on one bar has length 0.
        ' For example, records 10 to 25 give 15.
        nLength = nEndRec - nStartRec

        'length is in range
        bWithinLengthRange = (nLength >= nMinLength And nLength <= nMaxlength)

        ' An empty code turns the code filter off. When a code is given, the match ignores case.
        If sPatternCode.Length <> 0 Then
            bStrength = IIf(String.Compare(oPattern.GetPatternCodeFromKey(tPattern.sPatternKey),
                                           sPatternCode, True) <> 0, False, True)
        Else

            bStrength = True
        End If

        'pattern term
        bWithinTerm = CPatternUtils.WithinTerm(nEndRec - nStartRec, nTerm)
        ' Patterns still forming or expired never produce a signal.
        If Not bWithinLengthRange OrElse tPattern.nType <> CPatternBase.enuPatternType.enuPatternFormed OrElse
            tPattern.nStrength < nPatternPower OrElse Not bStrength OrElse Not bWithinTerm Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Returns nEndRec + 2 values, indices 0 to nEndRec + 1. The value is zero wherever no pattern
    ''' ends. For example, nEndRec = 99 gives 101 values.
    ''' </summary>
    Public Function RunSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, _
                                        ByVal oIndicators As CIndicatorLibBase, ByVal oPattern As CPatternBase, _
                                        ByVal nIndex As Integer) As Single()
        Dim oResults() As CPatternBase.TypePatternResult = Nothing
        Dim afMeasurements() As Single
        Dim nCtr As Integer
        Dim lSignalRec As Integer
        Dim nSignal As enuSignals

        oResults = oPattern.FindPatterns(oDP, oIndicators, oResults, nStartRec, nEndRec)

        ' afMeasurements starts as Nothing, so this just allocates a zeroed array.
        ReDim Preserve afMeasurements(nEndRec + 1)

        If Not oResults Is Nothing Then
            For nCtr = 0 To UBound(oResults)
                nSignal = IIf(oResults(nCtr).nDirection = CPatternBase.enuSignalSign.enuLong, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort)
                'store measurement in the location of the signal
                lSignalRec = oDP.FindRecordByDate(oResults(nCtr).dEndDate)
                ' When several patterns end on the same record, the last one in result order wins.
                If lSignalRec >= 0 AndAlso lSignalRec <= nEndRec + 1 Then
                    afMeasurements(lSignalRec) = oResults(nCtr).afMeasurements(nIndex)
                End If
            Next nCtr
        End If

        RunSystemMeasurements = afMeasurements

    End Function

    ''' <summary>
    ''' Draws each pattern whose start and end dates are both found, then the signal marks. oPlot
    ''' must be a CSystemPlotExBase for the final cast.
    ''' </summary>
    Public Sub PlotSignals(ByVal atResults() As CPatternBase.TypePatternResult, ByVal oDP As CNSDPBase, _
                            ByRef oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean, ByVal oPattern As CPatternBase)

        Dim lCtr As Integer
        Dim lEndRec As Integer
        Dim lStartRec As Integer

        If oPlot Is Nothing Then Exit Sub

        ' Exiting here also skips the signal marks, so a run with no results draws none.
        If atResults Is Nothing Then Exit Sub

        For lCtr = 0 To UBound(atResults)
            lStartRec = oDP.FindRecordByDate(atResults(lCtr).dStartDate)
            lEndRec = oDP.FindRecordByDate(atResults(lCtr).dEndDate)
            ' A negative record means the date was not found, so that pattern is skipped rather
            ' than drawn.
            If lStartRec >= 0 AndAlso lEndRec >= 0 Then
                oPattern.PlotSpecificPattern(oDP, oIndicators, oPlot, atResults(lCtr), _
                                                                    lStartRec, lEndRec)
            End If
        Next

        'plot cross marks
        CType(oPlot, CSystemPlotExBase).PlotPriceSignals(oSignals)

    End Sub

    ''' <summary>
    ''' The parameters of a system that hands its own, in order, to the editable parameters of
    ''' oPattern (as the systems' CreateSignals copy them) and reads the one after them as the
    ''' pattern power: names, types, defaults and enum choices as the pattern has them, the power
    ''' off (every strength). Returns their number.
    ''' </summary>
    Public Function PatternSystemParameters(ByVal oPattern As CPatternBase, ByRef asName() As String, ByRef anType() As enuParamType, ByRef afDefault() As Single, ByRef anEnumCount() As Integer, ByRef anEnumValues()() As Integer, ByRef asEnumNames()() As String) As Integer
        Dim lstName As New List(Of String), lstType As New List(Of enuParamType), lstDefault As New List(Of Single)
        Dim lstEnumCount As New List(Of Integer), lstEnumValues As New List(Of Integer()), lstEnumNames As New List(Of String())

        For i As Integer = 0 To oPattern.NumParameters - 1
            If oPattern.ParameterEditable(i) Then
                Dim anValues() As Integer = Nothing, asNames() As String = Nothing
                lstName.Add(oPattern.ParameterName(i))
                lstType.Add(oPattern.ParameterType(i))
                lstDefault.Add(oPattern.ParameterFixedValue(i))
                lstEnumCount.Add(If(oPattern.ParameterType(i) = enuParamType.enuParamTypeEnum, oPattern.ParameterDisplayEnum(i, anValues, asNames), 0))
                lstEnumValues.Add(anValues)
                lstEnumNames.Add(asNames)
            End If
        Next i
        lstName.Add("Pattern Power")
        lstType.Add(enuParamType.enuParamTypeInteger)
        lstDefault.Add(enuPatternPower.enuPatternPowerOff)
        lstEnumCount.Add(0)
        lstEnumValues.Add(Nothing)
        lstEnumNames.Add(Nothing)

        asName = lstName.ToArray()
        anType = lstType.ToArray()
        afDefault = lstDefault.ToArray()
        anEnumCount = lstEnumCount.ToArray()
        anEnumValues = lstEnumValues.ToArray()
        asEnumNames = lstEnumNames.ToArray()
        Return asName.Length
    End Function

End Module
