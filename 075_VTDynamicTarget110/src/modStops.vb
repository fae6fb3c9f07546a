' Plotting and price-level helpers for a chart study. PlotPriceZigZag builds a zigzag from a
' pivot-points calculation and draws it as one polyline. PlotLine and PlotPolyLine add lines to
' jagged arrays that grow in chunks, with the line count kept by the caller. The caller starts the
' count at 0, makes repeated calls with the same ByRef arrays, and then hands them to
' PlotPriceMultiLine or PlotPriceMultiPolyLine. Those two copy the lines into the two-dimensional
' arrays that the plot object takes. GetContingencyLevel turns an entry price and an offset in
' ATR, percent, pip or raw price units into a stop or target level.
Option Strict On
Imports ZenveLor

Module modStops

#Region "Declarations"

    ' line colors
    Public Const DARKGREY As Integer = &H808080
    Public Const BRIGHTRED As Integer = &H80FF
    Public Const BRIGHTPURPLE As Integer = &HFF60E0
    Public Const GREEN As Integer = &HC000
    Public Const WHITE As Integer = &HFFFFFF

    Public gofrmPictures As New frmPictures

#End Region

#Region "Public Method PlotPriceZigZag"
    Public Sub PlotPriceZigZag(ByVal oDP As CNSDPBase, _
                               ByVal oIndicators As CIndicatorLibBase, _
                               ByVal oPlot As CSystemPlotBase, _
                               ByVal nTerm As enuTerm, _
                               ByVal fParam As Single, _
                               ByVal lStartRecord As Integer, _
                               ByVal lEndRecord As Integer, _
                               ByVal lLineColor As Integer, _
                               ByVal nLineStyle As enuLineStyle, _
                               ByVal nLineWidth As Short)

        Dim aParams() As Single
        Dim anHighIndex() As Integer
        Dim anLowIndex() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim anZigZagIndex() As Integer
        Dim afZigZagPrice() As Single
        Dim nNumBreaks As Integer
        Dim nZZHigh As Integer
        Dim nZZLow As Integer
        Dim oOTDP As COTDPBase
        Dim oCalcs As CCalculationsBase

        ReDim aParams(0)
        aParams(0) = fParam
        oOTDP = DirectCast(oDP, COTDPBase)
        oCalcs = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, nTerm, aParams)
        ' Each record holds a bar index into the High and Low series, and -1 means no pivot yet,
        ' as the sentinel checks below rely on.
        anHighIndex = oCalcs.ArrayIntegerData(0) ' high bar index
        anLowIndex = oCalcs.ArrayIntegerData(1)  ' low bar index
        ' The output arrays are sized from the longer of the two index arrays, and only the first
        ' nNumBreaks entries are filled and plotted.
        j = CInt(IIf(anHighIndex.GetUpperBound(0) > anLowIndex.GetUpperBound(0), anHighIndex.GetUpperBound(0), anLowIndex.GetUpperBound(0)))
        ReDim anZigZagIndex(j)
        ReDim afZigZagPrice(j)
        j = 0
        ' Both start at -1 so that no point is emitted until a high pivot and a low pivot have
        ' each been seen.
        nZZHigh = -1
        nZZLow = -1
        For i = 0 To oDP.NumRec - 1

            ' Both pivots advanced on this bar. The earlier state decides their order. For
            ' example, with nZZHigh 10 and nZZLow 7, the low is taken first and then the high, so
            ' the line keeps alternating.
            If (anHighIndex(i) > nZZHigh) And (anLowIndex(i) > nZZLow) Then

                If nZZHigh > nZZLow Then
                    nZZLow = anLowIndex(i)
                    If (nZZHigh > -1) And (nZZLow > -1) Then
                        anZigZagIndex(j) = nZZLow
                        afZigZagPrice(j) = oDP.Low(nZZLow)
                        j += 1
                    End If
                    nZZHigh = anHighIndex(i)
                    If (nZZHigh > -1) And (nZZLow > -1) Then
                        anZigZagIndex(j) = nZZHigh
                        afZigZagPrice(j) = oDP.High(nZZHigh)
                        j += 1
                    End If
                Else
                    nZZHigh = anHighIndex(i)
                    If (nZZHigh > -1) And (nZZLow > -1) Then
                        anZigZagIndex(j) = nZZHigh
                        afZigZagPrice(j) = oDP.High(nZZHigh)
                        j += 1
                    End If
                    nZZLow = anLowIndex(i)
                    If (nZZHigh > -1) And (nZZLow > -1) Then
                        anZigZagIndex(j) = nZZLow
                        afZigZagPrice(j) = oDP.Low(nZZLow)
                        j += 1
                    End If
                End If

            ElseIf anHighIndex(i) > nZZHigh Then

                nZZHigh = anHighIndex(i)
                If (nZZHigh > -1) And (nZZLow > -1) Then
                    anZigZagIndex(j) = nZZHigh
                    afZigZagPrice(j) = oDP.High(nZZHigh)
                    j += 1
                End If

            ElseIf anLowIndex(i) > nZZLow Then

                nZZLow = anLowIndex(i)
                If (nZZHigh > -1) And (nZZLow > -1) Then
                    anZigZagIndex(j) = nZZLow
                    afZigZagPrice(j) = oDP.Low(nZZLow)
                    j += 1
                End If

            End If

        Next i
        ' The number of points actually written becomes the vertex count for the polyline.
        nNumBreaks = j

        oPlot.PlotPricePolyLine(anZigZagIndex, afZigZagPrice, nNumBreaks, lLineColor, nLineStyle, nLineWidth)

    End Sub

#End Region

#Region "Public Method PlotLine"

    Public Sub PlotLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, _
                        ByVal fY2 As Single, ByVal nStyleIndex As Short, _
                        ByRef afX()() As Single, ByRef afY()() As Single, _
                        ByRef anNumPoints() As Integer, _
                        ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)

        Dim nArraySize As Integer

        ' A zero count starts a fresh set. The outer arrays get two rows: row 0 holds every line's
        ' start point and row 1 its end point, indexed by line number.
        If nNumLines = 0 Then
            ReDim afX(1)
            ReDim afY(1)
            nArraySize = 0
        Else
            ' Capacity is read from anNumPoints, so all six arrays must stay the same length.
            nArraySize = anNumPoints.Length
        End If
        ' The arrays grow in steps of 16. With 16 lines already stored, the 17th call grows them
        ' from 16 to 32 slots.
        If (nNumLines + 1) > nArraySize Then
            nArraySize += 16
            ReDim Preserve afX(0)(nArraySize - 1)
            ReDim Preserve afY(0)(nArraySize - 1)
            ReDim Preserve afX(1)(nArraySize - 1)
            ReDim Preserve afY(1)(nArraySize - 1)
            ReDim Preserve anNumPoints(nArraySize - 1)
            ReDim Preserve anStyleIndex(nArraySize - 1)
        End If

        afX(0)(nNumLines) = nX1
        afY(0)(nNumLines) = fY1
        afX(1)(nNumLines) = nX2
        afY(1)(nNumLines) = fY2
        ' Every line stored here is a two-point segment.
        anNumPoints(nNumLines) = 2
        anStyleIndex(nNumLines) = nStyleIndex

        ' The caller's count is advanced, and it is the only record of how many slots are in use.
        nNumLines += 1

    End Sub

#End Region

#Region "Public Method PlotPriceMultiLine"

    Public Sub PlotPriceMultiLine(ByVal oPlot As CSystemPlotBase, _
                                  ByVal nStartRec As Integer, _
                                  ByVal nEndRec As Integer, _
                                  ByVal afX()() As Single, _
                                  ByVal afY()() As Single, _
                                  ByVal anNumPoints() As Integer, _
                                  ByVal anStyleIndex() As Short, _
                                  ByVal nNumLines As Integer, _
                                  ByVal anLineColor() As Integer, _
                                  ByVal anLineStyle() As enuLineStyle, _
                                  ByVal anLineWidth() As Short)

        Dim anFromIndex(,) As Single
        Dim anToIndex(,) As Single
        Dim anSlant() As Integer
        Dim i As Integer

        ' With no lines stored the arrays may still be empty, so nothing is sent to the plot.
        If nNumLines = 0 Then
            Exit Sub
        End If

        ' Row i gets line i's two x values in anFromIndex and its two y values in anToIndex. The
        ' declared bound gives one spare row.
        ReDim anFromIndex(nNumLines, 1)
        ReDim anToIndex(nNumLines, 1)

        For i = 0 To nNumLines - 1

            anFromIndex(i, 0) = afX(0)(i)
            anFromIndex(i, 1) = afX(1)(i)
            anToIndex(i, 0) = afY(0)(i)
            anToIndex(i, 1) = afY(1)(i)

        Next i

        ' anSlant is allocated zero-filled here. The other two are trimmed to the line count, and
        ' since they are ByVal, the caller's arrays are not resized.
        ReDim Preserve anSlant(nNumLines - 1)
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)

        oPlot.PlotPriceMultiPolyLine(anFromIndex, anToIndex, anSlant, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)

    End Sub

#End Region

#Region "Public Method PlotPolyLine"

    Public Sub PlotPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                            ByVal afValues() As Single, ByVal nStyleIndex As Short, _
                            ByRef afX()() As Single, ByRef afY()() As Single, _
                            ByRef anNumPoints() As Integer, _
                            ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)

        Dim nArraySize As Integer
        Dim i As Integer
        Dim nNumPoints As Integer

        nNumPoints = nEndRec - nStartRec + 1
        ' A range of one bar, or an end before the start, adds nothing and leaves the count
        ' unchanged.
        If nNumPoints <= 1 Then Exit Sub

        ' Unlike PlotLine, a zero count does not reset the arrays, and capacity grows in steps of
        ' 8.
        If nNumLines = 0 Then
            nArraySize = 0
        Else
            nArraySize = anNumPoints.Length
        End If
        If (nNumLines + 1) > nArraySize Then
            nArraySize += 8
            ReDim Preserve afX(nArraySize - 1)
            ReDim Preserve afY(nArraySize - 1)
            ReDim Preserve anNumPoints(nArraySize - 1)
            ReDim Preserve anStyleIndex(nArraySize - 1)
        End If
        ' Here the outer index is the line and the inner index the point, the reverse of
        ' PlotLine's layout, so arrays from the two methods cannot be mixed.
        ReDim Preserve afX(nNumLines)(nNumPoints - 1)
        ReDim Preserve afY(nNumLines)(nNumPoints - 1)

        For i = 0 To nNumPoints - 1

            ' X is the record number and Y the value at that record. With nStartRec 10 and nEndRec
            ' 12, the points are (10, v10), (11, v11) and (12, v12), so afValues must reach
            ' nEndRec.
            afX(nNumLines)(i) = nStartRec + i
            afY(nNumLines)(i) = afValues(nStartRec + i)

        Next i

        anNumPoints(nNumLines) = nNumPoints
        anStyleIndex(nNumLines) = nStyleIndex

        nNumLines += 1

    End Sub

#End Region

#Region "Public Method PlotPriceMultiPolyLine"
    Public Sub PlotPriceMultiPolyLine(ByVal oPlot As CSystemPlotBase, _
                                      ByVal nStartRec As Integer, _
                                      ByVal nEndRec As Integer, _
                                      ByVal afX()() As Single, _
                                      ByVal afY()() As Single, _
                                      ByVal anNumPoints() As Integer, _
                                      ByVal anStyleIndex() As Short, _
                                      ByVal nNumLines As Integer, _
                                      ByVal anLineColor() As Integer, _
                                      ByVal anLineStyle() As enuLineStyle, _
                                      ByVal anLineWidth() As Short)

        Dim anFromIndex(,) As Single
        Dim anToIndex(,) As Single
        Dim anSlant() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim nMaxPoints As Integer = -1

        If nNumLines = 0 Then Exit Sub
        For i = 0 To nNumLines - 1
            ' The longest line sets the column count of the two-dimensional arrays.
            If anNumPoints(i) > nMaxPoints Then
                nMaxPoints = anNumPoints(i)
            End If
        Next i

        ' The declared bounds give one spare row and column. Shorter lines leave their trailing
        ' cells at zero, and anNumPoints tells the plot how many cells each line uses.
        ReDim anFromIndex(nNumLines, nMaxPoints)
        ReDim anToIndex(nNumLines, nMaxPoints)

        For i = 0 To nNumLines - 1
            For j = 0 To anNumPoints(i) - 1

                ' anFromIndex receives the x values and anToIndex the y values.
                anFromIndex(i, j) = afX(i)(j)
                anToIndex(i, j) = afY(i)(j)

            Next j
        Next i

        ReDim Preserve anSlant(nNumLines - 1)
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)

        oPlot.PlotPriceMultiPolyLine(anFromIndex, anToIndex, anSlant, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)

    End Sub
#End Region

#Region "Public Method GetContingencyLevel"

    Public Function GetContingencyLevel(ByVal nEntryRec As Integer, ByVal bLong As Boolean, _
                                        ByVal nUnit As enuPriceUnit, ByVal fLevel As Single, _
                                        ByVal fEntryValue As Single, ByVal nATRPeriods As Integer, _
                                        ByVal bLossStop As Boolean, _
                                        ByVal oDP As CNSDPBase) As Single

        Dim fATR As Single
        Dim fOffset As Single

        If nUnit = enuPriceUnit.enuPriceUnitATR Then
            ' ATR is read at the bar before entry. Values outside plus or minus 1E38, or not above
            ' zero, fall back to 1% of the entry value. With a level of 2 and an ATR of 1.5, the
            ' offset is 3.
            fATR = oDP.ATREx(nEntryRec - 1, nATRPeriods)
            If (fATR > -1.0E+38) And (fATR < 1.0E+38) And (fATR > 0.0!) Then
                fOffset = fLevel * fATR
            Else  ' use 1% if we don't have an average bar range
                fOffset = fEntryValue * 0.01!
            End If
        ElseIf nUnit = enuPriceUnit.enuPriceUnitPercent Then
            ' The level is a percentage of the entry value: an entry of 50 at level 2 gives an
            ' offset of 1.
            fOffset = fEntryValue * fLevel / 100.0!
        ElseIf (nUnit = enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Then
            fOffset = fLevel * CSng(oDP.ProfitData.Pip)
        Else
            fOffset = fLevel
        End If

        ' A loss stop sits on the adverse side of entry. A long entry at 100 with an offset of 3
        ' gives 97, a short entry gives 103, and the result is rounded with the symbol's tick
        ' size.
        If bLossStop Then
            Return CStopBase.RoundLevel(fEntryValue + CSng(IIf(bLong, -fOffset, fOffset)), oDP.TickSize)
        End If

        ' Otherwise the level is a target on the favourable side: 103 for the long entry above and
        ' 97 for a short.
        Return CStopBase.RoundLevel(fEntryValue + CSng(IIf(bLong, fOffset, -fOffset)), oDP.TickSize)

    End Function

#End Region

End Module
