' Finds trendline patterns on an indicator series, narrows them by where each trendline ends up or
' by how steep it is, records and plots the resulting long and short signals, and draws pivot
' lines. It also merges the parameter and line lists of the indicator, the trendline finder and
' the system's own two thresholds into flat arrays, and copies edited values back into their
' owners. RunSignals cleans the series with RemoveFltFloor before searching. RecordSignals fills
' oSignals, and PlotSignals then draws it, so those two must run in that order for markers to
' appear. LoadParms, LoadLines, WriteParametersBack and WriteLinesBack all rely on one layout:
' indicator first, trendline finder second, system last.
Option Explicit On

Imports ZenveLor

Public Module modTALNERIASystemUtils

    Public Const mfMAX_BARS = 500.0!

    ''' <summary>
    ''' Indexes into the parallel arrays of structParms for the system's two thresholds.
    ''' enuNumParameters comes last, so it equals the count (2), and PrepTALNERIAParms stores it as
    ''' NumParameters.
    ''' </summary>
    Public Enum enuPARMS
        enuParmShortAbove
        enuParmLongBelow
        enuNumParameters
    End Enum


    ''' <summary>
    ''' Parallel arrays with one slot per parameter, indexed by enuPARMS. EnumNames and EnumValues
    ''' are jagged so that each enum parameter can carry its own list of choices.
    ''' </summary>
    Public Structure structParms

        Dim NumParameters As Integer            'This structure holds the parameters that are saved across runs
        Dim ParameterName() As String
        Dim ParameterType() As enuParamType
        Dim ParameterFixedValue() As Single
        Dim ParameterDisplayMin() As Single     'Minimum optimized value for parameter
        Dim ParameterDisplayMax() As Single     'Maximum optimized value for parameter
        Dim ParameterUsesUnit() As Boolean      'Parameter uses the short/long unit?
        Dim ParameterOptimized() As Boolean     'Has this parameter been optimized?
        Dim ParameterIncrementValue() As Single 'Value between parameter min and max for each optimized model step
        Dim EnumCount() As Integer
        Dim EnumNames()() As String
        Dim EnumValues()() As Integer

    End Structure

    ''' <summary>
    ''' Parallel arrays describing the system's own plotted lines, one slot per line; LoadLines
    ''' appends them after the indicator and trendline lines.
    ''' </summary>
    Public Structure structLines
        Dim NumLines As Integer
        Dim LineName() As String
        Dim LineColor() As System.Drawing.Color
        Dim LineStyle() As enuLineStyle
    End Structure


    ''' <summary>
    ''' Perform the signals and find patterns.
    ''' </summary>
    ''' <returns>Array of found patterns</returns>
    Public Function RunSignals( _
              ByVal nStartRec As Integer, _
              ByVal nEndRec As Integer, _
              ByVal oDP As CNSDPBase, _
              ByRef oSignals As CSignalsBase, _
              ByVal oIndicators As CIndicatorLibBase, _
              ByVal oPlot As CSystemPlotBase, _
              ByVal bPlot As Boolean, _
              ByVal oTrendline As CPatternTrendlines, _
              ByVal oInd As CIndicatorBase, _
              ByVal afInd() As Single) As CPatternBase.TypePatternResult()

        ' No value is assigned before this variable is handed to FindIndicatorPatterns, so it goes
        ' in as Nothing; only the returned array is used.
        Dim atResults() As CPatternBase.TypePatternResult

        ' Cleans the whole series from 0 to NumRec-1, not just nStartRec..nEndRec. Because the
        ' parameter is ByRef, the afInd used by the search below becomes Nothing when every value
        ' is the floor.
        RemoveFltFloor(afInd, 0, oDP.NumRec - 1)


        'Find the patterns
        atResults = oTrendline.FindIndicatorPatterns(oDP, oIndicators, atResults, nStartRec, nEndRec, afInd)
        Return atResults
    End Function

    ''' <summary>
    ''' Keeps results whose start and end dates fall on bars inside the window and whose trendline,
    ''' projected to the end bar, lies beyond the threshold for its direction. The output keeps
    ''' input order; it is empty when nothing passes and Nothing only when atResults is Nothing.
    ''' </summary>
    Public Function FilterSignals( _
        ByVal nStart As Integer, _
        ByVal nEnd As Integer, _
        ByVal fShortAbove As Single, _
        ByVal fLongBelow As Single, _
        ByVal fCenterVal As Single, _
        ByVal bMustCrossCenter As Boolean, _
        ByVal oDP As CNSDPBase, _
        ByVal afInd() As Single, _
        ByVal atResults() As CPatternBase.TypePatternResult _
    ) As CPatternBase.TypePatternResult()

        Dim afLastIndVal As Single
        Dim atFiltResults() As CPatternBase.TypePatternResult
        Dim fLastLineVal As Single
        Dim i As Integer
        Dim nEndXIndex As Integer
        Dim nStartXIndex As Integer
        Dim nXLen As Integer
        Dim nIP As Integer

        ' Create an array the same initial size as the original
        If atResults Is Nothing Then
            Return Nothing
        End If

        ' Sized for the case where every result passes, then trimmed to the kept count after the
        ' loop.
        ReDim atFiltResults(0 To UBound(atResults))
        nIP = 0

        'Filter out only signals that are ...
        For i = 0 To UBound(atResults)
            ' Dates are mapped back to bar indexes; a negative index means the date is not in the
            ' data, and the checks below drop that result.
            nStartXIndex = oDP.FindRecordByDate(atResults(i).dStartDate)
            nEndXIndex = oDP.FindRecordByDate(atResults(i).dEndDate)

            ' The nested tests require start >= nStart and nStart <= end <= nEnd; the start bar is
            ' not compared with nEnd.
            If nStartXIndex >= 0 Then
                If nStartXIndex >= nStart Then
                    If nEndXIndex >= 0 Then
                        If nEndXIndex >= nStart Then
                            If nEndXIndex <= nEnd Then

                                ' Despite the name, this is the indicator value at the pattern's
                                ' start bar, used as the "before" side of the center-crossing
                                ' test.
                                afLastIndVal = afInd(nStartXIndex)
                                ' Projects the pattern's trendline to its end bar. LineValue
                                ' returns 0 when the pattern cannot be rebuilt, and that 0 is then
                                ' tested against the thresholds like any other value.
                                fLastLineVal = LineValue(nEndXIndex, atResults(i), oDP, afInd)
                                nXLen = nEndXIndex - nStartXIndex + 1

                                ' And binds tighter than Or, so this reads (short and line above
                                ' fShortAbove) or (long and line below fLongBelow). Example: a
                                ' short whose line ends at 72 passes with fShortAbove 70; a long
                                ' whose line ends at 35 fails with fLongBelow 30.
                                If atResults(i).nDirection = CPatternBase.enuSignalSign.enuShort And fLastLineVal > fShortAbove _
                                Or atResults(i).nDirection = CPatternBase.enuSignalSign.enuLong And fLastLineVal < fLongBelow _
                                Then
                                    'If you have to cross center to emit, only add those that originally crossed
                                    'and those that now cross in the right direction.
                                    If bMustCrossCenter = False _
                                    Or (afLastIndVal <= fCenterVal Xor fLastLineVal <= fCenterVal) _
                                    Then
                                        atFiltResults(nIP) = atResults(i)
                                        nIP = nIP + 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' With nIP = 0 this gives a zero-length array (0 To -1), so callers get an empty result
        ' rather than Nothing.
        ReDim Preserve atFiltResults(0 To nIP - 1)

        Return atFiltResults

    End Function

    ''' <summary>
    ''' Uses the same window checks and line projection as FilterSignals, but judges each result by
    ''' the steepness of its line instead of by the value it ends at.
    ''' </summary>
    Public Function FilterSignalsBySlope( _
            ByVal nStart As Integer, _
            ByVal nEnd As Integer, _
            ByVal fShortAbove As Single, _
            ByVal fLongBelow As Single, _
            ByVal fCenterVal As Single, _
            ByVal oIndicators As CIndicatorLibBase, _
            ByVal oDP As CNSDPBase, _
            ByVal afInd() As Single, _
            ByVal atResults() As CPatternBase.TypePatternResult _
    ) As CPatternBase.TypePatternResult()

        Dim afLastIndVal As Single
        Dim atFiltResults() As CPatternBase.TypePatternResult
        Dim fLastLineVal As Single
        Dim fSlope As Single
        Dim i As Integer
        Dim nEndXIndex As Integer
        Dim nStartXIndex As Integer
        Dim nXLen As Integer
        Dim nIP As Integer

        ' Create an array the same initial size as the original
        If atResults Is Nothing Then
            Return Nothing
        End If

        ReDim atFiltResults(0 To UBound(atResults))
        nIP = 0

        'Filter out only signals that are ...
        For i = 0 To UBound(atResults)
            nStartXIndex = oDP.FindRecordByDate(atResults(i).dStartDate)
            nEndXIndex = oDP.FindRecordByDate(atResults(i).dEndDate)

            If nStartXIndex >= 0 Then
                If nStartXIndex >= nStart Then
                    If nEndXIndex >= 0 Then
                        If nEndXIndex >= nStart Then
                            If nEndXIndex <= nEnd Then

                                afLastIndVal = afInd(nStartXIndex)
                                fLastLineVal = LineValue(nEndXIndex, atResults(i), oDP, afInd)
                                nXLen = nEndXIndex - nStartXIndex + 1
                                fSlope = CSng(Math.Abs((fLastLineVal - afLastIndVal) / (oDP.ATREx(nEndXIndex, nXLen) * nXLen)))

                                ' Because fSlope is never negative, a short passes when it exceeds
                                ' fShortAbove, and a long passes when its negation is below
                                ' fLongBelow. With fSlope 0.75 and fLongBelow -0.5, -0.75 < -0.5,
                                ' so the long is kept; a positive fLongBelow lets every long
                                ' through.
                                If atResults(i).nDirection = CPatternBase.enuSignalSign.enuShort And fSlope > fShortAbove _
                                Or atResults(i).nDirection = CPatternBase.enuSignalSign.enuLong And -fSlope < fLongBelow _
                                Then
                                    atFiltResults(nIP) = atResults(i)
                                    nIP = nIP + 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ReDim Preserve atFiltResults(0 To nIP - 1)

        Return atFiltResults

    End Function

    ''' <summary>
    ''' Rebuilds a stored pattern and returns the value its trendline reaches at bar nX3, extending
    ''' past the last touch when nX3 lies beyond it. Returns 0 if the pattern or its blob cannot be
    ''' rebuilt.
    ''' </summary>
    Private Function LineValue( _
            ByVal nX3 As Integer, _
            ByVal tResult As CPatternBase.TypePatternResult, _
            ByVal oDP As CNSDPBase, _
            ByVal afInd() As Single _
    ) As Single

        Dim bError As Boolean
        Dim dSlope As Double
        Dim dIntercept As Double
        Dim fY1 As Single
        Dim fY2 As Single
        Dim nX1 As Integer
        Dim nX2 As Integer
        Dim tPattern As modCommonPattern.structPatterns

        'Rebuild the pattern and its trendline data
        bError = tPattern.RebuildPattern(tResult, oDP)
        ' The blob is decoded against the rebuilt key's start and end records, so RebuildPattern
        ' must run first to fill tPattern.tKey.
        tPattern.oBlob = CPatternTrendlines.CBlob.DecodeBlob(tResult.anBlobData, tPattern.tKey.nStartRec, tPattern.tKey.nEndRec, oDP.NumRec)
        ' A failure in either the rebuild or the decoding skips the projection.
        bError = bError Or CType(tPattern.oBlob, CPatternTrendlines.CBlob).bHasError

        If Not bError Then
            'The line runs from the pattern start to the last touch
            nX1 = tPattern.tKey.nStartRec
            ' The line passes through the indicator at the pattern's first bar and at the bar the
            ' blob records as its last touch.
            fY1 = afInd(nX1)
            nX2 = CType(tPattern.oBlob, CPatternTrendlines.CBlob).nLastTouch
            fY2 = afInd(nX2)

            ' Fits the straight line through the two points. Example: (10, 50) and (20, 40) give
            ' slope -1 and intercept 60, so at nX3 = 25 the value is 35.
            CLeastSquares.PointSlope(nX1, fY1, nX2, fY2, dSlope, dIntercept, 0)
            Return CSng(CLeastSquares.Value(dSlope, dIntercept, nX3))
        End If

        ' The error result is an ordinary number, so callers cannot tell it from a line that
        ' really ends at 0.
        Return 0
    End Function

    ''' <summary>
    ''' Go through and record all of the signals.
    ''' </summary>
    ''' <param name="atResults">Array of found patterns</param>
    ''' <param name="oSignals">Signal object</param>
    Public Sub RecordSignals( _
            ByVal atResults() As CPatternBase.TypePatternResult, _
            ByVal oDP As CNSDPBase, _
            ByRef oSignals As CSignalsBase, _
            ByVal afInd() As Single _
    )

        Dim nNewSig As enuSignals
        Dim nXEnd As Integer
        Dim nXEndLast As Integer
        Dim i As Integer

        ' -1 matches no real bar, so the first result whose date is found always gets a signal.
        nXEndLast = -1

        If atResults Is Nothing Then
            Exit Sub
        End If

        'Determine signals to plot
        For i = 0 To UBound(atResults)

            ' Results whose end date is not in the data are skipped; each recorded signal sits at
            ' the end bar, at the indicator value there.
            nXEnd = oDP.FindRecordByDate(atResults(i).dEndDate)
            If nXEnd <> -1 Then
                ' Any direction other than long is recorded as a short.
                nNewSig = CType(IIf(atResults(i).nDirection = CPatternBase.enuSignalSign.enuLong, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort), enuSignals)

                ' Only consecutive results sharing an end bar are collapsed. Results ending at
                ' bars 30, 30, 41, 30 produce signals at 30, 41 and 30 again, so input order
                ' decides which duplicates survive.
                If nXEnd <> nXEndLast Then
                    oSignals.AddSignalToPlot(nNewSig, nXEnd, afInd(nXEnd), enuPCDChartZone.enuChartZonePricePlot)
                    nXEndLast = nXEnd
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Generate the composite trendlines and the system signals
    ''' </summary>
    ''' <param name="atResults">Array of found patterns</param>
    ''' <param name="oSignals">Signal interface</param>
    ''' <param name="oIndicators">Indicator library</param>
    ''' <param name="oPlot">Plot interface</param>
    ''' <param name="oTrendline">Trendline interface</param>
    ''' <param name="oInd">Indicator interface</param>
    ''' <param name="afInd">Indicator values</param>
    Public Sub PlotSignals( _
            ByVal atResults() As CPatternBase.TypePatternResult, _
            ByVal oDP As CNSDPBase, _
            ByRef oSignals As CSignalsBase, _
            ByVal oIndicators As CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, _
            ByVal bPlot As Boolean, _
            ByVal oTrendline As CPatternTrendlines, _
            ByVal oInd As CIndicatorBase, _
            ByVal afInd() As Single, _
            ByVal afMin() As Single, _
            ByVal afMax() As Single, _
            ByVal bPriceChart As Boolean _
        )


        ' Draws nothing, neither patterns nor signals, when there is no plot or no results.
        If oPlot Is Nothing Then Exit Sub 'cannot plot

        If atResults Is Nothing Then
            Exit Sub
        End If

        ' Patterns are drawn first in every case; bPriceChart is passed on so that the pattern
        ' drawing and the signal call below follow the same chart type.
        oTrendline.PlotIndicatorPatterns(oDP, oIndicators, oPlot, atResults, afInd, afMin, afMax, bPriceChart)


        'Plot the signals per the standard
        If bPriceChart Then
            ' A price chart gets only the volume-style signal plot; otherwise the full signal plot
            ' receives afInd for both of its series arguments.
            oPlot.PlotVolumeSignals(oSignals)
        Else
            oPlot.PlotFullSignals(oSignals, afInd, afInd)
        End If

    End Sub

    ''' <summary>
    ''' Replaces the leading run of Single.MinValue placeholders with the first real value. The
    ''' search covers nStartRec..nEndRec, but the back-fill always starts at index 0. Example: [Min,
    ''' Min, 3, 5] searched over 0..3 becomes [3, 3, 3, 5].
    ''' </summary>
    Public Sub RemoveFltFloor( _
            ByRef afInd() As Single, _
          ByVal nStartRec As Integer, _
          ByVal nEndRec As Integer)


        Dim nFirstFiniteRec As Integer
        Dim i As Integer

        'Some indicators take a large number of bars to achieve a meaningful value.
        '    Lowering the indicator to such a low floor that plotting causes compile errors.
        '    Search for the first value that is >smf_INDBAD
        'Chg 3/24/05 Fix floor value problem by locating the first non-floor value.
        For nFirstFiniteRec = nStartRec To nEndRec
            ' Only the exact Single.MinValue counts as the floor; any other value, however small,
            ' ends the search.
            If afInd(nFirstFiniteRec) <> Single.MinValue Then Exit For
        Next

        ' When the loop finishes without Exit For, its counter ends at nEndRec + 1, which is how
        ' "no real value" is detected. Because afInd is ByRef, the caller's array is then replaced
        ' by Nothing.
        If nFirstFiniteRec > nEndRec Then
            afInd = Nothing
            Exit Sub
        Else
            ' Values after nFirstFiniteRec are left as they are, including any later floor values.
            For i = 0 To nFirstFiniteRec - 1
                afInd(i) = afInd(nFirstFiniteRec)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Computes pivot points for each selected term, gathers the segments of all terms into one
    ''' CMultiLines, and plots them in a single call with the caller's color, style and width
    ''' arrays.
    ''' </summary>
    Public Sub PlotPivots( _
            ByVal afInd() As Single, _
            ByVal nSelectedPivotTerms As CTrendline.enuPivotTerms, _
            ByVal nLineIndex As Integer, _
            ByVal nExtensionIndex As Integer, _
            ByVal oPlot As CSystemPlotBase, _
            ByVal oDP As CNSDPBase, _
            ByVal anLineColor() As Integer, _
            ByVal anLineStyle() As enuLineStyle, _
            ByVal anLineWidth() As Short, _
            ByVal afMin() As Single, _
            ByVal afMax() As Single, _
            ByVal oIndicators As CIndicatorLibBase)


        Dim oLines As CMultiLines
        Dim i As Integer
        Dim nTerm As enuTerm
        Dim oTLData As CTrendline.structData

        'Create some data structures to hold lines and data
        oLines = New CMultiLines
        ' The same indicator array fills both of the first two arguments.
        oTLData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)

        With oTLData
            'Calculate those pivots requested
            i = 1
            ' i is a bit mask that doubles each pass (1, 2, 4), so bit 1 selects term 0, bit 2
            ' term 1 and bit 4 term 2. A selection of 5 computes terms 0 and 2 only.
            For nTerm = 0 To 2
                If (CInt(nSelectedPivotTerms) And i) <> 0 Then
                    ' Terms whose pivot setup fails add no lines. Lines from the terms that
                    ' succeed all pile into the same oLines, without extensions.
                    If .InitPivotPoints(nTerm, oIndicators) Then
                        GetPivotLines(nLineIndex, nExtensionIndex, False, oLines, oTLData)
                    End If
                End If
                i = i << 1
            Next
        End With

        ' Runs even when no term added a line.
        oLines.PlotFullMultiLine( _
                    anLineColor, _
                    anLineStyle, _
                    anLineWidth, _
                    oPlot, _
                    afMin, _
                    afMax)

    End Sub

    ''' <summary>
    ''' Walks the pivots in order, adding one segment on nLineIndex from each pivot to the next.
    ''' When bShowExtensions is set, it also adds a horizontal and a vertical segment on
    ''' nExtensionLineIndex from each pivot toward nX2.
    ''' </summary>
    Friend Sub GetPivotLines( _
            ByVal nLineIndex As Integer, _
            ByVal nExtensionLineIndex As Integer, _
            ByVal bShowExtensions As Boolean, _
            ByRef oLines As CMultiLines, _
            ByVal oTLData As CTrendline.structData)
        'Unfolds the pivot lines into line segments

        Dim nX0 As Integer
        Dim nX1 As Integer
        Dim nX2 As Integer
        Dim i As Integer
        Dim nTerm0 As CTrendline.enuDataSelection
        Dim nTerm1 As CTrendline.enuDataSelection

        ' nX0 starts at -1, before any bar index, as the search position for the first
        ' GetNextPivot call.
        nX0 = -1
        'The prior pivot

        If Not CTrendline.GetNextPivot(oTLData, nTerm1, nX0, nX2) Then
            ' With no pivot found, nothing is added.
            Exit Sub
        End If

        If bShowExtensions Then
            ' The extension runs level from the pivot at its own value to nX2, then vertically at
            ' nX2 to the data value there. Example: a pivot at bar 10 with value 50, and nX2 = 15
            ' with value 47, give (10,50)-(15,50) and (15,50)-(15,47).
            Call oLines.AddNewLine(nX0, oTLData.ArrData(nTerm1)(nX0), nX2, oTLData.ArrData(nTerm1)(nX0), nExtensionLineIndex, enuBoxStyle.enuBoxStyleSimple, oTLData.oDP)
            Call oLines.AddNewLine(nX2, oTLData.ArrData(nTerm1)(nX0), nX2, oTLData.ArrData(nTerm1)(nX2), nExtensionLineIndex, enuBoxStyle.enuBoxStyleSimple, oTLData.oDP)
        End If

        ' i and nTerm0 keep the previous pivot's bar and data series, because each pass reads nX0
        ' and nTerm1 afresh after GetNextPivot.
        i = nX0
        nTerm0 = nTerm1

        Do While CTrendline.GetNextPivot(oTLData, nTerm1, nX0, nX2)
            ' Each end of a segment is read from its own series, nTerm0 for the previous pivot and
            ' nTerm1 for the current one.
            Call oLines.AddNewLine(i, oTLData.ArrData(nTerm0)(i), nX0, oTLData.ArrData(nTerm1)(nX0), nLineIndex, enuBoxStyle.enuBoxStyleSimple, oTLData.oDP)

            If bShowExtensions Then
                Call oLines.AddNewLine( _
                            nX0, _
                            oTLData.ArrData(nTerm1)(nX0), _
                            nX2, _
                            oTLData.ArrData(nTerm1)(nX0), _
                            nExtensionLineIndex, _
                            enuBoxStyle.enuBoxStyleSimple, _
                            oTLData.oDP)
                Call oLines.AddNewLine( _
                            nX2, _
                            oTLData.ArrData(nTerm1)(nX0), _
                            nX2, _
                            oTLData.ArrData(nTerm1)(nX2), _
                            nExtensionLineIndex, _
                            enuBoxStyle.enuBoxStyleSimple, _
                            oTLData.oDP)
            End If

            i = nX0
            nTerm0 = nTerm1

        Loop

    End Sub

    ''' <summary>
    ''' These trendline parameters are fixed for this system and cannot be edited. The names are
    ''' those of CPatternTrendlines.enuPARMS nearest to the ones the earlier parameter layout had.
    ''' </summary>
    Friend Sub OverrideEditableParameters(ByVal oTrendlines As CPatternTrendlines)

        ' Clearing these nine flags is meant to drop these parameters from the lists LoadParms
        ' builds and WriteParametersBack reads, since both filter on ParameterEditable. Call this
        ' before either of them so both see the same set.
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmPivotTerm) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmFindReversals) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmDistanceLimit) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmMinDistPnts) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmMaxDistPnts) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmMinLength) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmMaxLength) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmMinAngle) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuPARMS.enuParmMaxAngle) = False

    End Sub

    ''' <summary>
    ''' Fills the caller's arrays with the indicator's lines, then the trendline finder's, then the
    ''' system's own, one index after another. Nothing here resizes the arrays, so they must already
    ''' hold the sum of the three NumLines counts; line widths are not copied.
    ''' </summary>
    Public Sub LoadLines(ByVal oInd As CIndicatorBase, _
                         ByVal oTrendlines As CPatternTrendlines, _
                         ByVal nNumLines As Integer, _
                         ByRef asLineName() As String, _
                         ByRef anLineColor() As System.Drawing.Color, _
                         ByRef anLineStyle() As enuLineStyle, _
                         ByRef tSysParms As modTALNERIASystemUtils.structLines)


        Dim i As Integer
        Dim j As Integer

        j = 0

        For i = 0 To oInd.NumLines - 1
            asLineName(j) = oInd.LineName(i)
            anLineColor(j) = oInd.LineColor(i)
            anLineStyle(j) = oInd.LineStyle(i)
            j = j + 1
        Next


        For i = 0 To oTrendlines.NumLines - 1
            asLineName(j) = oTrendlines.LineName(i)
            anLineColor(j) = oTrendlines.LineColor(i)
            anLineStyle(j) = oTrendlines.LineStyle(i)
            j = j + 1
        Next

        ' The system lines sit last, after the two groups WriteLinesBack hands back to oInd and
        ' oTrendlines, so they stay with the caller.
        For i = 0 To tSysParms.NumLines - 1
            asLineName(j) = tSysParms.LineName(i)
            anLineColor(j) = tSysParms.LineColor(i)
            anLineStyle(j) = tSysParms.LineStyle(i)
            j = j + 1
        Next

    End Sub

    ''' <summary>
    ''' Lists a system's parameters in the order WriteParametersBack reads them: the indicator's,
    ''' the trendlines' editable ones (with their enum choices), then tSysParms. Returns their count.
    ''' </summary>
    Public Function LoadParms(ByVal oInd As CIndicatorBase, _
                              ByVal oTrendlines As CPatternTrendlines, _
                              ByVal tSysParms As modTALNERIASystemUtils.structParms, _
                              ByRef asParmName() As String, _
                              ByRef anParmType() As enuParamType, _
                              ByRef afParmValue() As Single, _
                              ByRef afDisplayMin() As Single, _
                              ByRef afDisplayMax() As Single, _
                              ByRef anEnumCount() As Integer, _
                              ByRef anEnumValues()() As Integer, _
                              ByRef asEnumNames()() As String) As Integer


        Dim i As Integer
        Dim j As Integer
        ' The middle group is sized by NumUserParms but filled by the ParameterEditable test. The
        ' two must agree on the count, or the arrays end up too short or with empty trailing
        ' slots.
        Dim nNumParms As Integer = oInd.NumParameters + oTrendlines.NumUserParms + tSysParms.NumParameters

        ' ReDim without Preserve discards whatever the caller passed in; with zero parameters
        ' these become empty arrays (upper bound -1).
        ReDim asParmName(nNumParms - 1)
        ReDim anParmType(nNumParms - 1)
        ReDim afParmValue(nNumParms - 1)
        ReDim afDisplayMin(nNumParms - 1)
        ReDim afDisplayMax(nNumParms - 1)
        ReDim anEnumCount(nNumParms - 1)
        ReDim anEnumValues(nNumParms - 1)
        ReDim asEnumNames(nNumParms - 1)

        j = 0

        For i = 0 To oInd.NumParameters - 1
            asParmName(j) = oInd.ParameterName(i)
            anParmType(j) = oInd.ParameterType(i)
            afParmValue(j) = oInd.ParameterFixedValue(i)
            afDisplayMin(j) = oInd.ParameterDisplayMin(i)
            afDisplayMax(j) = oInd.ParameterDisplayMax(i)
            ' Only enum parameters get choice lists. ParameterDisplayEnum is handed the jagged
            ' slots at j and its return value becomes anEnumCount(j); other types keep a count of
            ' 0 and Nothing lists.
            If anParmType(j) = enuParamType.enuParamTypeEnum Then anEnumCount(j) = oInd.ParameterDisplayEnum(i, anEnumValues(j), asEnumNames(j))
            j = j + 1
        Next

        For i = 0 To oTrendlines.NumParameters - 1
            ' This skip must match WriteParametersBack exactly, since that method advances j only
            ' on the same test.
            If oTrendlines.ParameterEditable(i) Then
                asParmName(j) = oTrendlines.ParameterName(i)
                anParmType(j) = oTrendlines.ParameterType(i)
                afParmValue(j) = oTrendlines.ParameterFixedValue(i)
                afDisplayMin(j) = oTrendlines.ParameterDisplayMin(i)
                afDisplayMax(j) = oTrendlines.ParameterDisplayMax(i)
                If anParmType(j) = enuParamType.enuParamTypeEnum Then anEnumCount(j) = oTrendlines.ParameterDisplayEnum(i, anEnumValues(j), asEnumNames(j))
                j = j + 1
            End If
        Next

        ' System parameters keep enum count 0 and Nothing lists, since the enum fields of
        ' tSysParms are not copied.
        For i = 0 To tSysParms.NumParameters - 1
            asParmName(j) = tSysParms.ParameterName(i)
            anParmType(j) = tSysParms.ParameterType(i)
            afParmValue(j) = tSysParms.ParameterFixedValue(i)
            afDisplayMin(j) = tSysParms.ParameterDisplayMin(i)
            afDisplayMax(j) = tSysParms.ParameterDisplayMax(i)
            j = j + 1
        Next

        Return nNumParms

    End Function

    ''' <summary>
    ''' Copies color, style and width from the system's combined line list back to the indicator and
    ''' then to the trendline finder, walking j in the order LoadLines used. The system's own lines,
    ''' which come after these two groups, are not touched.
    ''' </summary>
    Public Sub WriteLinesBack(ByVal oMe As CSystemBase, _
                              ByVal oInd As CIndicatorBase, _
                              ByVal oTrendlines As CPatternTrendlines)


        Dim i As Integer
        Dim j As Integer

        j = 0

        For i = 0 To oInd.NumLines - 1
            oInd.LineColor(i) = oMe.LineColor(j)
            oInd.LineStyle(i) = oMe.LineStyle(j)
            oInd.LineWidth(i) = oMe.LineWidth(j)
            j = j + 1
        Next


        For i = 0 To oTrendlines.NumLines - 1
            oTrendlines.LineColor(i) = oMe.LineColor(j)
            oTrendlines.LineStyle(i) = oMe.LineStyle(j)
            oTrendlines.LineWidth(i) = oMe.LineWidth(j)
            j = j + 1
        Next

    End Sub


    ''' <summary>
    ''' The system's parameters run as LoadLines orders the lines: the indicator's, then the
    ''' trendlines' editable ones (NumUserParms), then the system's own. Copies the first two groups
    ''' back into oInd and oTrendlines before either computes.
    ''' </summary>
    Public Sub WriteParametersBack(ByVal oMe As CSystemBase, _
                                   ByVal oInd As CIndicatorBase, _
                                   ByVal oTrendlines As CPatternTrendlines)

        Dim i As Integer
        Dim j As Integer

        j = 0

        ' j tracks the position in oMe's combined list; the system's own parameters follow the two
        ' groups and are left in oMe.
        For i = 0 To oInd.NumParameters - 1
            oInd.ParameterValue(i) = oMe.ParameterValue(j)
            j = j + 1
        Next

        For i = 0 To oTrendlines.NumParameters - 1
            If oTrendlines.ParameterEditable(i) Then
                oTrendlines.ParameterValue(i) = oMe.ParameterValue(j)
                j = j + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Fills tSysParms with the two thresholds and tSysLines with one "Pivots" line, and reports
    ''' their counts through mnNumSystemParms and mnNumSystemLines.
    ''' </summary>
    Public Sub PrepTALNERIAParms(ByVal mfCENTER_VALUE As Single, _
                          ByVal mfLOWEST_VALUE As Single, _
                          ByVal mfHIGHEST_VALUE As Single, _
                          ByVal mfIncrement_Value As Single, _
                          ByVal fShortAbove As Single, _
                          ByVal fLongBelow As Single, _
                          ByRef mnNumSystemParms As Integer, _
                          ByRef mnNumSystemLines As Integer, _
                          ByRef tSysParms As modTALNERIASystemUtils.structParms, _
                          ByRef tSysLines As modTALNERIASystemUtils.structLines)

        ' Both threshold arguments are replaced by the center before use. They are ByVal, so only
        ' the fixed values stored below see this and the caller's variables stay unchanged.
        fShortAbove = mfCENTER_VALUE
        fLongBelow = mfCENTER_VALUE


        'Parameter list - my goal is to parm as few as possible!
        'So, I'll use the limit over/under center instead of the lowest/highest values
        With tSysParms
            ReDim .ParameterName(0 To 1)                '2 parameters
            .ParameterName(enuPARMS.enuParmShortAbove) = "Short Above" 'The parameter name
            .ParameterName(enuPARMS.enuParmLongBelow) = "Long Below"
            ReDim .ParameterType(0 To 1)                'Parameter types
            .ParameterType(enuPARMS.enuParmShortAbove) = enuParamType.enuParamTypeFloat 'enuParamType enumeration
            .ParameterType(enuPARMS.enuParmLongBelow) = enuParamType.enuParamTypeFloat 'enuParamType enumeration
            ReDim .ParameterFixedValue(0 To 1)                'Values of fixed parameters
            .ParameterFixedValue(enuPARMS.enuParmShortAbove) = fShortAbove
            .ParameterFixedValue(enuPARMS.enuParmLongBelow) = fLongBelow
            ReDim .ParameterDisplayMin(0 To 1)              'Minimum optimized value for parameter
            ' The ranges split at the center. With center 50, lowest 0 and highest 100, Short
            ' Above spans 50 to 100, Long Below spans 0 to 50, and both start at 50.
            .ParameterDisplayMin(enuPARMS.enuParmShortAbove) = mfCENTER_VALUE
            .ParameterDisplayMin(enuPARMS.enuParmLongBelow) = mfLOWEST_VALUE
            ReDim .ParameterDisplayMax(0 To 1)              'Maximum optimized value for parameter
            .ParameterDisplayMax(enuPARMS.enuParmShortAbove) = mfHIGHEST_VALUE
            .ParameterDisplayMax(enuPARMS.enuParmLongBelow) = mfCENTER_VALUE
            ReDim .ParameterUsesUnit(0 To 1)                'Parameter uses the short/long unit?
            .ParameterUsesUnit(enuPARMS.enuParmShortAbove) = False
            .ParameterUsesUnit(enuPARMS.enuParmLongBelow) = False
            ReDim .ParameterOptimized(0 To 1)               'Has this parameter been optimized?
            .ParameterOptimized(enuPARMS.enuParmShortAbove) = False
            .ParameterOptimized(enuPARMS.enuParmLongBelow) = False
            ReDim .ParameterIncrementValue(0 To 1)          'Value between parameter min and max for each optimized model step
            .ParameterIncrementValue(enuPARMS.enuParmShortAbove) = mfIncrement_Value
            .ParameterIncrementValue(enuPARMS.enuParmLongBelow) = mfIncrement_Value

            ReDim .EnumCount(0 To 1)
            .EnumCount(enuPARMS.enuParmShortAbove) = 0
            .EnumCount(enuPARMS.enuParmLongBelow) = 0
            ' Both thresholds are float parameters, so they carry no choice lists.
            ReDim .EnumNames(0 To 1)
            .EnumNames(enuPARMS.enuParmShortAbove) = Nothing
            .EnumNames(enuPARMS.enuParmLongBelow) = Nothing
            ReDim .EnumValues(0 To 1)
            .EnumValues(enuPARMS.enuParmShortAbove) = Nothing
            .EnumValues(enuPARMS.enuParmLongBelow) = Nothing

            ' enuNumParameters is 2, the size every ReDim above uses; adding a member to enuPARMS
            ' means growing each of those arrays as well.
            .NumParameters = enuPARMS.enuNumParameters
            mnNumSystemParms = .NumParameters
        End With


        With tSysLines
            ReDim .LineName(0 To 0)
            .LineName(0) = "Pivots"
            ReDim .LineColor(0 To 0)
            .LineColor(0) = System.Drawing.Color.Black
            ReDim .LineStyle(0 To 0)
            .LineStyle(0) = enuLineStyle.enuLineStyleSolid

            ' Taken from the array length, so the count follows however many names were given room
            ' above.
            .NumLines = .LineName.Length
            mnNumSystemLines = .NumLines
        End With

    End Sub

End Module
