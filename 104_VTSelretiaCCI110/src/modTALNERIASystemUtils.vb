' Helpers for a trading system that finds trendline patterns on an indicator series, filters them,
' turns them into chart signals and builds the system's parameter and line tables. RunSignals
' backfills the indicator's leading Single.MinValue floor and asks CPatternTrendlines for
' patterns. FilterSignals or FilterSignalsBySlope then keep the results whose end falls in the
' requested range and whose projected trendline value, from LineValue, passes the short and long
' thresholds. RecordSignals and PlotSignals turn the survivors into signals and drawings.
' LoadLines and WriteLinesBack share one line order: indicator lines, then trendline lines, then
' system lines.
Imports System.Drawing
Imports ZenveLor.CPatternBase
Imports ZenveLor.modCommonPattern
Imports ZenveLor.enuPivotPointTerms
Imports ZenveLor.CIndicatorBase
Imports ZenveLor.CPlottableBase
Imports VTIndicators110.modCLeastSquares
Module modTALNERIASystemUtils
    Public Const mfMAX_BARS As Single = 500
    ''' <summary>
    ''' The values index the structParms arrays: enuParmShortAbove is 0 and enuParmLongBelow is 1,
    ''' and enuNumParameters (2) is the count that PrepTALNERIAParms reports.
    ''' </summary>
    Public Enum enuPARMS
        enuParmShortAbove
        enuParmLongBelow
        enuNumParameters
    End Enum
    ''' <summary>
    ''' Parallel arrays, each indexed by parameter number; EnumNames and EnumValues are jagged, with
    ''' one inner array per parameter, and are Nothing for a parameter without enumerated choices.
    ''' </summary>
    Public Structure structParms
        Dim NumParameters As Integer
        Dim ParameterName() As String
        Dim ParameterType() As ZenveLor.enuParamType
        Dim ParameterFixedValue() As Single
        Dim ParameterDisplayMin() As Single
        Dim ParameterDisplayMax() As Single
        Dim ParameterUsesUnit() As Boolean
        Dim ParameterOptimized() As Boolean
        Dim ParameterIncrementValue() As Single
        Dim EnumCount() As Integer
        Dim EnumNames()() As String
        Dim EnumValues()() As Integer
    End Structure
    ''' <summary>
    ''' Parallel per-line arrays; NumLines is set from the length of LineName.
    ''' </summary>
    Public Structure structLines
        Dim NumLines As Integer
        Dim LineName() As String
        Dim LineColor() As Color
        Dim LineStyle() As ZenveLor.enuLineStyle
    End Structure
    ''' <summary>
    ''' The backfill scans the whole series, 0 to NumRec-1, not just nStartRec..nEndRec, and writes
    ''' into the caller's array, because arrays are reference types even when passed ByVal. If every
    ''' value is the floor, only this method's local afInd becomes Nothing, and that Nothing is what
    ''' FindIndicatorPatterns receives.
    ''' </summary>
    Public Function RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByRef oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean, ByVal oTrendline As CPatternTrendlines, ByVal oInd As ZenveLor.CIndicatorBase, ByVal afInd() As Single) As TypePatternResult()
        Dim atResults() As TypePatternResult

        RemoveFltFloor(afInd, 0, oDP.NumRec - 1)

        atResults = oTrendline.FindIndicatorPatterns(oDP, oIndicators, atResults, nStartRec, nEndRec, afInd)

        Return atResults
    End Function
    Public Function FilterSignals(ByVal nStart As Integer, ByVal nEnd As Integer, ByVal fShortAbove As Single, ByVal fLongBelow As Single, ByVal fCenterVal As Single, ByVal bMustCrossCenter As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal afInd() As Single, ByVal atResults() As TypePatternResult) As TypePatternResult()
        Dim i As Integer, nPatIndex As Integer, nStartRec As Integer, nEndRec As Integer
        Dim afSortedResults() As TypePatternResult, fLineValue As Single, fStartValue As Single, nLen As Integer

        ' Nothing in gives Nothing out; otherwise the output is sized for the case where every
        ' result is kept and is trimmed after the loop.
        If atResults Is Nothing Then Return Nothing
        ReDim afSortedResults(UBound(atResults))

        For i = 0 To UBound(atResults)
            nStartRec = oDP.FindRecordByDate(atResults(i).dStartDate)
            nEndRec = oDP.FindRecordByDate(atResults(i).dEndDate)

            ' Both dates must resolve to records at or above 0, the start must be at or after
            ' nStart, and the end must lie in nStart..nEnd. A pattern that began before nStart is
            ' dropped even when it ends inside the range.
            If nStartRec >= 0 AndAlso nStartRec >= nStart AndAlso nEndRec >= 0 AndAlso nEndRec >= nStart AndAlso nEndRec <= nEnd Then

                fStartValue = afInd(nStartRec)
                ' The trendline is projected to the end record. When LineValue cannot rebuild the
                ' pattern it returns 0, so such a result is judged as if the line sat at 0.
                fLineValue = LineValue(nEndRec, atResults(i), oDP, afInd)
                nLen = nEndRec - nStartRec + 1

                ' Shorts need the projected value strictly above fShortAbove and longs strictly
                ' below fLongBelow. With fShortAbove = 70, a short ending at 75 passes and one
                ' ending at 70 does not.
                If (atResults(i).nDirection = enuSignalSign.Short And (fLineValue > fShortAbove)) OrElse (atResults(i).nDirection = enuSignalSign.Long And (fLineValue < fLongBelow)) Then
                    ' The Xor is true only when the start value and the projected value lie on
                    ' opposite sides of the centre, with a value equal to the centre counted as
                    ' below. For example, with centre 50, a start of 40 and a line value of 75
                    ' give True Xor False, so the result is kept; a start of 60 with 75 gives
                    ' False Xor False, so it is rejected.
                    If (Not bMustCrossCenter) OrElse (bMustCrossCenter AndAlso (fStartValue <= fCenterVal Xor fLineValue <= fCenterVal)) Then
                        afSortedResults(nPatIndex) = atResults(i)
                        nPatIndex += 1
                    End If
                End If
            End If
        Next i

        ' When nothing is kept this becomes ReDim Preserve of -1, which yields an empty array, not
        ' Nothing.
        ReDim Preserve afSortedResults(nPatIndex - 1)

        Return afSortedResults
    End Function
    Public Function FilterSignalsBySlope(ByVal nStart As Integer, ByVal nEnd As Integer, ByVal fShortAbove As Single, ByVal fLongBelow As Single, ByVal fCenterVal As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oDP As ZenveLor.CNSDPBase, ByVal afInd() As Single, ByVal atResults() As TypePatternResult) As TypePatternResult()
        Dim i As Integer, nPatIndex As Integer, nStartRec As Integer, nEndRec As Integer
        Dim afSortedResults() As TypePatternResult, fLineValue As Single, fStartValue As Single, nLen As Integer, fAngleX As Single

        If atResults Is Nothing Then Return Nothing
        ReDim afSortedResults(UBound(atResults))

        For i = 0 To UBound(atResults)
            nStartRec = oDP.FindRecordByDate(atResults(i).dStartDate)
            nEndRec = oDP.FindRecordByDate(atResults(i).dEndDate)

            If nStartRec >= 0 AndAlso nStartRec >= nStart AndAlso nEndRec >= 0 AndAlso nEndRec >= nStart AndAlso nEndRec <= nEnd Then

                fStartValue = afInd(nStartRec)
                fLineValue = LineValue(nEndRec, atResults(i), oDP, afInd)
                nLen = nEndRec - nStartRec + 1
                ' The steepness is the absolute change along the line divided by oDP.ATREx for the
                ' pattern's length times that length. For example, a start of 40, a line value of
                ' 60, ATREx = 2 and nLen = 10 give 20 / 20 = 1.
                fAngleX = CSng(Math.Abs((fLineValue - fStartValue) / (oDP.ATREx(nEndRec, nLen) * nLen)))

                ' fAngleX is never negative, so a short passes when it exceeds fShortAbove and a
                ' long passes when it exceeds -fLongBelow. With the angle 1 from the example, a
                ' long passes for fLongBelow = -0.5 because -1 < -0.5.
                If (atResults(i).nDirection = enuSignalSign.Short And (fAngleX > fShortAbove)) OrElse (atResults(i).nDirection = enuSignalSign.Long And (-fAngleX < fLongBelow)) Then
                    afSortedResults(nPatIndex) = atResults(i)
                    nPatIndex += 1
                End If
            End If
        Next i

        ReDim Preserve afSortedResults(nPatIndex - 1)

        Return afSortedResults
    End Function

    ''' <summary>
    ''' The pattern is rebuilt from the stored result and its blob is decoded over the pattern's
    ''' start and end records. The line through the indicator at the start record and at the blob's
    ''' last touch is then evaluated at record nX3.
    ''' </summary>
    Private Function LineValue(ByVal nX3 As Integer, ByVal tResult As TypePatternResult, ByVal oDP As ZenveLor.CNSDPBase, ByVal afInd() As Single) As Single
        Dim bError As Boolean, tPat As modCommonPattern.structPatterns
        Dim nX1 As Integer, nX2 As Integer, fY1 As Single, fY2 As Single, dSlope As Double, dConst As Double

        'set up the trendline
        'Get the common pattern struct, and find point information
        bError = tPat.RebuildPattern(tResult, oDP)
        tPat.oBlob = CPatternTrendlines.CBlob.DecodeBlob(tResult.anBlobData, tPat.tKey.nStartRec, tPat.tKey.nEndRec, oDP.NumRec)
        ' An error from either rebuilding or decoding counts, so a bad key or a bad blob both stop
        ' here.
        bError = bError Or CType(tPat.oBlob, CPatternTrendlines.CBlob).bHasError

        If bError Then Return 0

        'determine slope
        'get the first and outer values
        nX1 = tPat.tKey.nStartRec
        fY1 = afInd(nX1)
        ' The second anchor is the blob's last touch record, not the pattern's end record. For
        ' example, points (10, 30) and (20, 40) on a straight line give 45 at nX3 = 25.
        nX2 = CType(tPat.oBlob, CPatternTrendlines.CBlob).nLastTouch
        fY2 = afInd(nX2)

        'find Slope and Constant
        CLeastSquares.PointSlope(nX1, fY1, nX2, fY2, dSlope, dConst, 0)

        'find the current value
        Return CSng(CLeastSquares.Value(dSlope, dConst, nX3))
    End Function

    ''' <summary>
    ''' Each result that resolves to a record becomes one chart signal at its end record. The signal
    ''' is placed at the indicator value there in the main zone.
    ''' </summary>
    Public Sub RecordSignals(ByVal atResults() As TypePatternResult, ByVal oDP As ZenveLor.CNSDPBase, ByRef oSignals As ZenveLor.CSignalsBase, ByVal afInd() As Single)
        Dim i As Integer, nSignalIndex As Integer = -1, nSignal As ZenveLor.enuSignals, nEndRec As Integer

        If atResults Is Nothing Then Return
        For i = 0 To UBound(atResults)
            nEndRec = oDP.FindRecordByDate(atResults(i).dEndDate)

            If nEndRec <> -1 Then
                ' Any direction other than Long is recorded as a Short signal.
                nSignal = CType(IIf(atResults(i).nDirection = enuSignalSign.Long, ZenveLor.enuSignals.Long, ZenveLor.enuSignals.Short), ZenveLor.enuSignals)

                ' Only repeats next to each other are suppressed, because the check is against the
                ' record last added. End records 5, 5, 7, 5 produce signals at 5, 7 and 5.
                If nEndRec <> nSignalIndex Then
                    oSignals.AddSignalToPlot(nSignal, nEndRec, afInd(nEndRec), ZenveLor.enuPCDChartZone.Main)
                    nSignalIndex = nEndRec
                End If
            End If
        Next i
    End Sub

    Public Sub PlotSignals(ByVal atResults() As TypePatternResult, ByVal oDP As ZenveLor.CNSDPBase, ByRef oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean, ByVal oTrendline As CPatternTrendlines, ByVal oInd As ZenveLor.CIndicatorBase, ByVal afInd() As Single, ByVal afMin() As Single, ByVal afMax() As Single, ByVal bPriceChart As Boolean)

        ' Without a plot or without results nothing is drawn, not even the stored signals.
        If oPlot Is Nothing Then Exit Sub
        If atResults Is Nothing Then Exit Sub

        ' The patterns are drawn first; the branch below then adds the signal markers to whichever
        ' chart bPriceChart selects.
        oTrendline.PlotIndicatorPatterns(oDP, oIndicators, oPlot, atResults, afInd, afMin, afMax, bPriceChart)

        If bPriceChart Then
            '@ adds to price chart signals
            oPlot.PlotVolumeSignals(oSignals)
        Else
            '@ adds to Indicator chart signals
            oPlot.PlotFullSignals(oSignals, afInd, afInd)
        End If
    End Sub

    ''' <summary>
    ''' The series is treated as starting at the first value in nStartRec..nEndRec that differs from
    ''' Single.MinValue. For example, [MinValue, MinValue, 3.2, 4] becomes [3.2, 3.2, 3.2, 4].
    ''' </summary>
    Public Sub RemoveFltFloor(ByRef afInd() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim i As Integer, j As Integer

        For i = nStartRec To nEndRec
            If afInd(i) <> Single.MinValue Then Exit For
        Next

        ' This is reached when the whole range is floor values, and also when nStartRec > nEndRec,
        ' because the loop then never runs and i stays at nStartRec. The caller's variable is then
        ' set to Nothing through ByRef.
        If i > nEndRec Then
            afInd = Nothing
            Exit Sub
        End If

        ' The backfill always starts at index 0, so when nStartRec > 0 the entries before
        ' nStartRec are overwritten too.
        For j = 0 To i - 1
            afInd(j) = afInd(i)
        Next j
    End Sub

    ''' <summary>
    ''' Pivot lines from each selected term are collected into one CMultiLines, with afInd passed as
    ''' both data arrays, and are then drawn in a single PlotFullMultiLine call.
    ''' </summary>
    Friend Sub PlotPivots(ByVal afInd() As Single, ByVal nSelectedPivotTerms As CTrendline.enuPivotTerms, ByVal nLineIndex As Integer, ByVal nExtensionIndex As Integer, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal oDP As ZenveLor.CNSDPBase, ByVal anLineColor() As Integer, ByVal anLineStyle() As ZenveLor.enuLineStyle, ByVal anLineWidth() As Short, ByVal afMin() As Single, ByVal afMax() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim nMask As Integer, nTL As ZenveLor.enuTerm, oPivotLines As CMultiLines = New CMultiLines
        Dim oTLData As CTrendline.structData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)

        nMask = 1
        ' The mask doubles on every step of the term loop, so the first term is tested against bit
        ' 1, the next against bit 2 and so on. The bits of nSelectedPivotTerms must follow the
        ' order of enuTerm values.
        For nTL = ZenveLor.enuTerm.Primary To ZenveLor.enuTerm.Tertiary
            If (nSelectedPivotTerms And nMask) <> 0 Then
                ' A term whose pivot points fail to initialise adds no lines; extensions are
                ' always off here.
                If oTLData.InitPivotPoints(nTL, oIndicators) Then GetPivotLines(nLineIndex, nExtensionIndex, False, oPivotLines, oTLData)
            End If
            nMask <<= 1
        Next

        oPivotLines.PlotFullMultiLine(anLineColor, anLineStyle, anLineWidth, oPlot, afMin, afMax)
    End Sub
    ''' <summary>
    ''' The first GetNextPivot call, seeded with nV4 = -1, finds the starting pivot; with none found
    ''' no lines are added. Each later pivot is joined to the one before it, which gives a zig-zag
    ''' through consecutive pivots in the arrays chosen by eTL.
    ''' </summary>
    Friend Sub GetPivotLines(ByVal nLineIndex As Integer, ByVal nExtensionLineIndex As Integer, ByVal bShowExtensions As Boolean, ByRef oLines As CMultiLines, ByVal oTLData As CTrendline.structData)
        Dim nTL As Integer, eTL As CTrendline.enuDataSelection, nV3 As Integer, nV4 As Integer, eO As CTrendline.enuDataSelection

        'init
        nV4 = -1
        'get the second touch point
        If Not CTrendline.GetNextPivot(oTLData, eTL, nV4, nV3) Then Return

        'reverse the direction of the trendline for the extensions
        If bShowExtensions Then
            'Extension of V4 to the right
            'Extension of V3 to the right
            'Connector from V3 to V4
            oLines.AddNewLine(nV4, oTLData.ArrData(eTL)(nV4), nV3, oTLData.ArrData(eTL)(nV4), nExtensionLineIndex, ZenveLor.enuBoxStyle.None, oTLData.oDP)
            ' With the line above, this draws an L shape: a horizontal segment at V4's value from
            ' V4 to V3, then a vertical drop at V3 from V4's value to V3's own value.
            oLines.AddNewLine(nV3, oTLData.ArrData(eTL)(nV4), nV3, oTLData.ArrData(eTL)(nV3), nExtensionLineIndex, ZenveLor.enuBoxStyle.None, oTLData.oDP)
        End If

        'loop for each entry after the starting entry
        nTL = nV4
        ' eO keeps the data selection of the previous pivot, so each segment starts on the array
        ' that pivot was read from even if GetNextPivot switches eTL.
        eO = eTL
        Do While CTrendline.GetNextPivot(oTLData, eTL, nV4, nV3)
            'main line from original co-ord to the outer of the last extension
            oLines.AddNewLine(nTL, oTLData.ArrData(eO)(nTL), nV4, oTLData.ArrData(eTL)(nV4), nLineIndex, ZenveLor.enuBoxStyle.None, oTLData.oDP)
            'reverse the direction of the trendline for the extensions
            If bShowExtensions Then
                'Extension of V4 to the right
                'Extension of V3 to the right
                'Connector from V3 to V4
                oLines.AddNewLine(nV4, oTLData.ArrData(eTL)(nV4), nV3, oTLData.ArrData(eTL)(nV4), nExtensionLineIndex, ZenveLor.enuBoxStyle.None, oTLData.oDP)
                oLines.AddNewLine(nV3, oTLData.ArrData(eTL)(nV4), nV3, oTLData.ArrData(eTL)(nV3), nExtensionLineIndex, ZenveLor.enuBoxStyle.None, oTLData.oDP)
            End If
            ' The pivot just reached becomes the start of the next segment.
            nTL = nV4 : eO = eTL

        Loop

    End Sub

    ''' <summary>
    ''' Only these nine entries of mabParmIsEditable are changed; every other parameter keeps
    ''' whatever editability it already had.
    ''' </summary>
    Friend Sub OverrideEditableParameters(ByVal oTrendlines As CPatternTrendlines)
        'by default, all parms editable = true so change only those needed
        'note that array starts at 1. Ignore element 0
        'MANUALLY SET TO FALSE:
        'parm 1 : auto adjust
        'rest 3-10

        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmAutoAdjust) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmUsePivotPrimary) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmUsePivotSecondary) = False

        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmBandedPct) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmS1MinBars) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmS2MinBars) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmS2S3TouchOutBars) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmS3MinBars) = False
        oTrendlines.mabParmIsEditable(CPatternTrendlines.enuParameters.enuParmS4TouchOut) = False
    End Sub

    ''' <summary>
    ''' The output arrays are filled in one run: all indicator lines, then the trendline lines, then
    ''' the system lines from tSysParms. The arrays must hold at least the sum of the three counts;
    ''' nNumLines is not used to size or limit them.
    ''' </summary>
    Friend Sub LoadLines(ByVal oInd As ZenveLor.CIndicatorBase, ByVal oTrendlines As CPatternTrendlines, ByVal nNumLines As Integer, ByRef asLineName() As String, ByRef anLineColor() As Color, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef tSysParms As structLines)
        'copy subsytem lines
        'system lines
        Dim nLine As Integer, nLineIndex As Integer

        'OVERLAY LINES
        nLine = 0
        ' The indicator block is always enuNumLines long, which fixes the offset where the
        ' trendline block starts.
        For nLineIndex = 0 To CIndicatorBase.enuLines.enuNumLines - 1
            asLineName(nLine) = oInd.LineName(nLineIndex)
            anLineColor(nLine) = CType(oInd.LineColor(nLineIndex), Color)
            anLineStyle(nLine) = oInd.LineStyle(nLineIndex)
            nLine += 1
        Next

        'TRENDLINE LINES
        nLineIndex = 0
        For nLineIndex = 0 To oTrendlines.NumLines - 1
            asLineName(nLine) = oTrendlines.LineName(nLineIndex)
            anLineColor(nLine) = CType(oTrendlines.LineColor(nLineIndex), Color)
            anLineStyle(nLine) = oTrendlines.LineStyle(nLineIndex)
            nLine += 1
        Next

        'SYSTEM LINES
        For nLineIndex = 0 To tSysParms.NumLines - 1
            asLineName(nLine) = tSysParms.LineName(nLineIndex)
            anLineColor(nLine) = CType(tSysParms.LineColor(nLineIndex), Color)
            anLineStyle(nLine) = tSysParms.LineStyle(nLineIndex)
            nLine += 1
        Next
    End Sub
    ''' <summary>
    ''' This reverses LoadLines for its first two blocks, reading colour, style and width from oMe
    ''' at the same offsets. System lines are not copied back, so the two methods must keep the same
    ''' block order.
    ''' </summary>
    Friend Sub WriteLinesBack(ByVal oMe As ZenveLor.CSystemBase, ByVal oInd As ZenveLor.CIndicatorBase, ByVal oTrendlines As CPatternTrendlines)
        'copy subsytem lines
        'system lines
        Dim nLine As Integer, nLineIndex As Integer

        'OVERLAY LINES
        nLine = 0
        For nLineIndex = 0 To CIndicatorBase.enuLines.enuNumLines - 1
            oInd.LineColor(nLineIndex) = oMe.LineColor(nLine)
            oInd.LineStyle(nLineIndex) = oMe.LineStyle(nLine)
            oInd.LineWidth(nLineIndex) = oMe.LineWidth(nLine)
            nLine += 1
        Next

        'TRENDLINE LINES
        nLineIndex = 0
        For nLineIndex = 0 To oTrendlines.NumLines - 1
            oTrendlines.LineColor(nLineIndex) = oMe.LineColor(nLine)
            oTrendlines.LineStyle(nLineIndex) = oMe.LineStyle(nLine)
            oTrendlines.LineWidth(nLineIndex) = oMe.LineWidth(nLine)
            nLine += 1
        Next
    End Sub
    ''' <summary>
    ''' Builds a two-parameter table with Short Above ranging from centre to highest and Long Below
    ''' from lowest to centre, plus one system line.
    ''' </summary>
    Friend Sub PrepTALNERIAParms(ByVal mfCENTER_VALUE As Single, ByVal mfLOWEST_VALUE As Single, ByVal mfHIGHEST_VALUE As Single, ByVal mfIncrement_Value As Single, ByVal fShortAbove As Single, ByVal fLongBelow As Single, ByRef mnNumSystemParms As Integer, ByRef mnNumSystemLines As Integer, ByRef tSysParms As structParms, ByRef tSysLines As structLines)
        ' Both parameters are ByVal, so the caller's thresholds are unchanged; here they only make
        ' both fixed values equal to the centre.
        fShortAbove = mfCENTER_VALUE
        fLongBelow = mfCENTER_VALUE

        With tSysParms
            ' An upper bound of 1 gives two slots, matching enuParmShortAbove (0) and
            ' enuParmLongBelow (1). ParameterType, ParameterUsesUnit and ParameterOptimized are
            ' left at their defaults.
            ReDim .ParameterName(1)
            ReDim .ParameterType(1)
            ReDim .ParameterFixedValue(1)
            ReDim .ParameterDisplayMin(1)
            ReDim .ParameterDisplayMax(1)
            ReDim .ParameterUsesUnit(1)
            ReDim .ParameterOptimized(1)
            ReDim .ParameterIncrementValue(1)
            ReDim .EnumCount(1)
            ReDim .EnumNames(1)
            ReDim .EnumValues(1)

            .ParameterName(enuPARMS.enuParmShortAbove) = "Short Above"
            .ParameterDisplayMin(enuPARMS.enuParmShortAbove) = mfCENTER_VALUE
            .ParameterDisplayMax(enuPARMS.enuParmShortAbove) = mfHIGHEST_VALUE
            .ParameterIncrementValue(enuPARMS.enuParmShortAbove) = mfIncrement_Value
            .ParameterFixedValue(enuPARMS.enuParmShortAbove) = fShortAbove

            .ParameterName(enuPARMS.enuParmLongBelow) = "Long Below"
            .ParameterDisplayMin(enuPARMS.enuParmLongBelow) = mfLOWEST_VALUE
            .ParameterDisplayMax(enuPARMS.enuParmLongBelow) = mfCENTER_VALUE
            .ParameterIncrementValue(enuPARMS.enuParmLongBelow) = mfIncrement_Value
            .ParameterFixedValue(enuPARMS.enuParmLongBelow) = fLongBelow

            ' Neither parameter has enumerated choices, so the counts are zero and the jagged
            ' entries stay Nothing.
            .EnumCount(0) = 0 : .EnumCount(1) = 0
            .EnumNames(0) = Nothing : .EnumNames(1) = Nothing
            .EnumValues(0) = Nothing : .EnumValues(1) = Nothing

            .NumParameters = 2
            ' Both NumParameters and the reported count are 2, matching enuNumParameters.
            mnNumSystemParms = enuPARMS.enuNumParameters
        End With

        With tSysLines
            ReDim .LineName(0)
            ReDim .LineColor(0)
            ReDim .LineStyle(0)

            .LineName(0) = "Pivots" : .LineColor(0) = Color.Black : .LineStyle(0) = ZenveLor.enuLineStyle.Solid
            ' One slot was allocated, so NumLines and mnNumSystemLines are both 1.
            .NumLines = .LineName.Length
            mnNumSystemLines = .NumLines
        End With
    End Sub
End Module
