Option Strict On


Imports ZenveLor
Imports VelnoMex
Module modPlotting
    ''' <summary>
    ''' Appends one segment covering nStartRec to nEndRec inclusive, with bar numbers as X.
    ''' Segments under two points are skipped. For example, 10 to 14 adds five points, and 10 to
    ''' 10 adds nothing.
    ''' </summary>
    Public Sub PlotPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                            ByVal afValues() As Single, ByVal nStyleIndex As Short, _
                            ByRef afX()() As Single, ByRef afY()() As Single, _
                            ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, _
                            ByRef nNumLines As Integer)
        Dim i As Integer    'Loop counter...

        Dim lLen As Integer
        Dim lLenLineIndex As Integer

        lLen = nEndRec - nStartRec + 1

        If lLen > 1 Then
            'We have to use a constant for the likes of a Self-Adjusting because
            'they typically plot 2 lines, each using a different price scaling basis,
            'but plot on one pane.  We can use ReDim Preserve subsequently only if
            'we ReDim the array correctly (dimensioned) the first time...
            If nNumLines = 0 Then
                lLenLineIndex = 0
            Else
                lLenLineIndex = anNumPoints.Length
            End If

            If nNumLines + 1 > lLenLineIndex Then
                ' Grows eight slots at a time. nNumLines, not the array length, counts the
                ' lines in use.
                lLenLineIndex += 8

                ReDim Preserve afX(lLenLineIndex - 1)
                ReDim Preserve afY(lLenLineIndex - 1)
                ReDim Preserve anNumPoints(lLenLineIndex - 1)
                ReDim Preserve anStyleIndex(lLenLineIndex - 1)
            End If

            ReDim Preserve afX(nNumLines)(lLen - 1) 'The X array, of X lines
            ReDim Preserve afY(nNumLines)(lLen - 1) 'The Y array, of Y lines

            For i = 0 To lLen - 1
                afX(nNumLines)(i) = nStartRec + i
                afY(nNumLines)(i) = afValues(nStartRec + i)
            Next i

            anNumPoints(nNumLines) = lLen   'The number of points in each of the line(s)...
            anStyleIndex(nNumLines) = nStyleIndex

            'And increment the line counter
            nNumLines += 1
        End If

    End Sub

    ''' <summary>
    ''' Copies the jagged lines into rectangular arrays for the plot call.
    ''' </summary>
    Public Sub PlotPriceMultiPolyLine(ByVal oPlot As CSystemPlotBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
        ByVal afX()() As Single, ByVal afY()() As Single, ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, _
        ByVal nNumLines As Integer, ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)
        Dim i As Integer
        Dim nNumColumns As Integer

        Dim afXR(,) As Single
        Dim afYR(,) As Single
        Dim anSIA() As Integer


        'Call to the plot class on a PlotPriceMultiPollyLine on the price pane...
        'Generate RS arrays (X & Y values)...
        nNumColumns = -1 ' All

        If nNumLines = 0 Then Exit Sub

        'Find the maximum number of columns needed for X & Y value arrays...
        For i = 0 To nNumLines - 1
            If anNumPoints(i) > nNumColumns Then
                nNumColumns = anNumPoints(i)
            End If
        Next i

        ' VB bounds are inclusive, so there is one spare row and column. Shorter lines are
        ' padded with zeros.
        ReDim afXR(nNumLines, nNumColumns)
        ReDim afYR(nNumLines, nNumColumns)

        For i = 0 To nNumLines - 1
            For j As Integer = 0 To anNumPoints(i) - 1
                afXR(i, j) = afX(i)(j)
                afYR(i, j) = afY(i)(j)
            Next j
        Next i

        'Redim SIA to coincide with the RS arrays...
        ReDim Preserve anSIA(nNumLines - 1)
        ' Drops the spare slots so each array matches nNumLines. These are local copies of the
        ' references, so the caller's arrays are not resized.
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)

        'Now plot...
        oPlot.PlotPriceMultiPolyLine(afXR, afYR, anSIA, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)
    End Sub
End Module
