Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' Helpers the stops share: the bounds of a valid value, and the line buffers the Plot methods fill
''' and hand to the chart in one call.
''' </summary>
Public Module modStops

    ' A value at or beyond these bounds (an ATR or average not yet known) is no value.
    Friend Const BAD_LOW_VALUE As Single = -1.0E+38
    Friend Const BAD_HIGH_VALUE As Single = 1.0E+38

    ''' <summary>
    ''' Integer series of the pivot (zig-zag) calculation: 0 holds the latest high pivot of each bar,
    ''' 1 the latest low pivot. A long stop sits under a low pivot, a short stop over a high one.
    ''' </summary>
    Friend Enum enuDataIndexType
        eIndexForShorts = 0
        eIndexForLongs = 1
    End Enum

    ''' <summary>
    ''' Style index of a stop line: 0 for the level in force, 1 for the line leading up to it.
    ''' </summary>
    Friend Enum enuExitCalcReset
        eNoReset = 0
        eUnknown = 1
    End Enum

    ''' <summary>
    ''' Draws the zig-zag of the pivot calculation for nTerm: a point at the High of each high pivot
    ''' and at the Low of each low pivot, in the order they became known.
    ''' </summary>
    Friend Sub PlotPriceZigZag(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, ByVal nTerm As enuTerm, ByVal fParam As Single, _
            ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal lLineColor As Integer, _
            ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)

        Dim afParam() As Single = {fParam}
        Dim oCalc As CCalculationsBase = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, nTerm, afParam)
        If oCalc Is Nothing Then Exit Sub
        Dim anHigh() As Integer = oCalc.ArrayIntegerData(0)
        Dim anLow() As Integer = oCalc.ArrayIntegerData(1)
        If anHigh Is Nothing Or anLow Is Nothing Then Exit Sub

        Dim anIndex(2 * oDP.NumRec) As Integer
        Dim afValue(2 * oDP.NumRec) As Single
        Dim nCount As Integer
        Dim nLastHigh As Integer = -1
        Dim nLastLow As Integer = -1

        For lRec As Integer = lStartRecord To lEndRecord
            Dim bNewHigh As Boolean = anHigh(lRec) > nLastHigh
            Dim bNewLow As Boolean = anLow(lRec) > nLastLow
            ' When both move on one bar, the older kind of extreme goes first so the line alternates.
            If bNewHigh And bNewLow And anLow(lRec) < anHigh(lRec) Then
                nLastLow = anLow(lRec) : AddZigZagPoint(nLastLow, oDP.Low(nLastLow), nLastHigh, nLastLow, anIndex, afValue, nCount)
                nLastHigh = anHigh(lRec) : AddZigZagPoint(nLastHigh, oDP.High(nLastHigh), nLastHigh, nLastLow, anIndex, afValue, nCount)
            Else
                If bNewHigh Then nLastHigh = anHigh(lRec) : AddZigZagPoint(nLastHigh, oDP.High(nLastHigh), nLastHigh, nLastLow, anIndex, afValue, nCount)
                If bNewLow Then nLastLow = anLow(lRec) : AddZigZagPoint(nLastLow, oDP.Low(nLastLow), nLastHigh, nLastLow, anIndex, afValue, nCount)
            End If
        Next

        If nCount > 1 Then oPlot.PlotPricePolyLine(anIndex, afValue, nCount, lLineColor, nLineStyle, nLineWidth)
    End Sub

    ' A point counts only once both a high and a low pivot are known.
    Private Sub AddZigZagPoint(ByVal nBar As Integer, ByVal fValue As Single, ByVal nLastHigh As Integer, ByVal nLastLow As Integer, _
            ByRef anIndex() As Integer, ByRef afValue() As Single, ByRef nCount As Integer)
        If nLastHigh < 0 Or nLastLow < 0 Then Exit Sub
        anIndex(nCount) = nBar
        afValue(nCount) = fValue
        nCount += 1
    End Sub

    ''' <summary>
    ''' Appends a two-point line to the buffers: afX(0)/afY(0) hold the start points, afX(1)/afY(1)
    ''' the end points. nNumLines = 0 starts new buffers.
    ''' </summary>
    Friend Sub PlotLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, _
            ByVal nStyleIndex As Short, ByRef afX()() As Single, ByRef afY()() As Single, _
            ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)

        If nNumLines = 0 Then
            ReDim afX(1)
            ReDim afY(1)
            ReDim anNumPoints(-1)
            ReDim anStyleIndex(-1)
        End If
        If nNumLines >= anNumPoints.Length Then
            For nPoint As Integer = 0 To 1
                ReDim Preserve afX(nPoint)(nNumLines + 15)
                ReDim Preserve afY(nPoint)(nNumLines + 15)
            Next
            ReDim Preserve anNumPoints(nNumLines + 15)
            ReDim Preserve anStyleIndex(nNumLines + 15)
        End If

        afX(0)(nNumLines) = nX1
        afY(0)(nNumLines) = fY1
        afX(1)(nNumLines) = nX2
        afY(1)(nNumLines) = fY2
        anNumPoints(nNumLines) = 2
        anStyleIndex(nNumLines) = nStyleIndex
        nNumLines += 1
    End Sub

    ''' <summary>
    ''' Draws the nNumLines lines that PlotLine gathered.
    ''' </summary>
    Friend Sub PlotPriceMultiLine(ByVal oPlot As CSystemPlotBase, ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer, ByVal afX()() As Single, ByVal afY()() As Single, _
            ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, _
            ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)

        If nNumLines = 0 Then Exit Sub
        Dim afXPoints(nNumLines - 1, 1) As Single
        Dim afYPoints(nNumLines - 1, 1) As Single
        For nLine As Integer = 0 To nNumLines - 1
            For nPoint As Integer = 0 To 1
                afXPoints(nLine, nPoint) = afX(nPoint)(nLine)
                afYPoints(nLine, nPoint) = afY(nPoint)(nLine)
            Next
        Next
        DrawLines(oPlot, afXPoints, afYPoints, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)
    End Sub

    ''' <summary>
    ''' Appends the values of afValues from nStartRec to nEndRec as one line: afX(line)(point) holds
    ''' the bar numbers, afY(line)(point) the values. A range of one bar adds nothing.
    ''' </summary>
    Friend Sub PlotPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afValues() As Single, _
            ByVal nStyleIndex As Short, ByRef afX()() As Single, ByRef afY()() As Single, _
            ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)

        Dim nNumPoints As Integer = nEndRec - nStartRec + 1
        If nNumPoints <= 1 Then Exit Sub

        If nNumLines = 0 OrElse nNumLines >= anNumPoints.Length Then
            ReDim Preserve afX(nNumLines + 7)
            ReDim Preserve afY(nNumLines + 7)
            ReDim Preserve anNumPoints(nNumLines + 7)
            ReDim Preserve anStyleIndex(nNumLines + 7)
        End If

        ReDim afX(nNumLines)(nNumPoints - 1)
        ReDim afY(nNumLines)(nNumPoints - 1)
        For nIndex As Integer = 0 To nNumPoints - 1
            afX(nNumLines)(nIndex) = nStartRec + nIndex
            afY(nNumLines)(nIndex) = afValues(nStartRec + nIndex)
        Next
        anNumPoints(nNumLines) = nNumPoints
        anStyleIndex(nNumLines) = nStyleIndex
        nNumLines += 1
    End Sub

    ''' <summary>
    ''' Draws the nNumLines lines that PlotPolyLine gathered.
    ''' </summary>
    Friend Sub PlotPriceMultiPolyLine(ByVal oPlot As CSystemPlotBase, ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer, ByVal afX()() As Single, ByVal afY()() As Single, _
            ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, _
            ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)

        If nNumLines = 0 Then Exit Sub
        Dim nMostPoints As Integer
        For nLine As Integer = 0 To nNumLines - 1
            nMostPoints = Math.Max(nMostPoints, anNumPoints(nLine))
        Next
        Dim afXPoints(nNumLines - 1, nMostPoints - 1) As Single
        Dim afYPoints(nNumLines - 1, nMostPoints - 1) As Single
        For nLine As Integer = 0 To nNumLines - 1
            For nPoint As Integer = 0 To anNumPoints(nLine) - 1
                afXPoints(nLine, nPoint) = afX(nLine)(nPoint)
                afYPoints(nLine, nPoint) = afY(nLine)(nPoint)
            Next
        Next
        DrawLines(oPlot, afXPoints, afYPoints, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)
    End Sub

    Private Sub DrawLines(ByVal oPlot As CSystemPlotBase, ByVal afXPoints(,) As Single, ByVal afYPoints(,) As Single, _
            ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, _
            ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)
        Dim anBox(nNumLines - 1) As Integer
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)
        oPlot.PlotPriceMultiPolyLine(afXPoints, afYPoints, anBox, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)
    End Sub

End Module
