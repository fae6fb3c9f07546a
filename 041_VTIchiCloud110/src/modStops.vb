' Builds multi-segment polylines for price plots. PlotPolyLine appends one line per call into
' caller-owned jagged arrays, growing them as needed. PlotPriceMultiPolyLine copies those lines
' into rectangular arrays and passes them to the plot object. The caller keeps nNumLines and the
' four arrays between calls, starts nNumLines at 0, and passes the same set on once every line is
' added.
Option Strict On
Option Explicit On

Imports ZenveLor

Module modStops
    Public Sub PlotPolyLine( _
                    nStartRec As Integer, _
                    nEndRec As Integer, _
                    ByVal afValues() As Single, _
                    nStyleIndex As Short, _
                    ByRef afX()() As Single, _
                    ByRef afY()() As Single, _
                    ByRef anNumPoints() As Integer, _
                    ByRef anStyleIndex() As Short, _
                    ByRef nNumLines As Integer _
                    )
        Dim nNumPoints As Integer
        Dim nNumExisting As Integer
        Dim nRec As Integer
        Dim nIndex As Integer

        nNumPoints = (nEndRec - nStartRec + 1)

        ' A single point cannot be connected, so nStartRec 5 with nEndRec 5 adds nothing; a
        ' reversed range is skipped too.
        If nNumPoints <= 1 Then
            Exit Sub
        End If

        ' A zero line count treats capacity as zero, so the next step sizes all four arrays to 8
        ' slots.
        If nNumLines = 0 Then
            nNumExisting = 0
        Else
            nNumExisting = anNumPoints.Length
        End If

        ' Capacity grows in blocks of eight: with 8 slots full, adding the ninth line grows all
        ' four arrays to 16.
        If (nNumLines + 1) > nNumExisting Then
            nNumExisting = nNumExisting + 8

            ReDim Preserve afX(nNumExisting - 1)
            ReDim Preserve afY(nNumExisting - 1)
            ReDim Preserve anNumPoints(nNumExisting - 1)
            ReDim Preserve anStyleIndex(nNumExisting - 1)
        End If


        ' Each line gets inner arrays sized exactly to its point count.
        ReDim Preserve afX(nNumLines)(nNumPoints - 1)
        ReDim Preserve afY(nNumLines)(nNumPoints - 1)

        For nRec = 0 To nNumPoints - 1
            nIndex = (nStartRec + nRec)

            ' X stores the record number rather than the position within the line, so the line
            ' lines up with its bars.
            afX(nNumLines)(nRec) = nIndex
            afY(nNumLines)(nRec) = afValues(nIndex)
        Next nRec

        anNumPoints(nNumLines) = nNumPoints
        anStyleIndex(nNumLines) = nStyleIndex

        nNumLines = nNumLines + 1       ' we now have another line to connect points with
    End Sub

    Public Sub PlotPriceMultiPolyLine( _
                                        oPlot As CSystemPlotBase, _
                                        nStartRec As Integer, _
                                        nEndRec As Integer, _
                                        afX()() As Single, _
                                        afY()() As Single, _
                                        anNumPoints() As Integer, _
                                        anStyleIndex() As Short, _
                                        nNumLines As Integer, _
                                        anLineColor() As Integer, _
                                        anLineStyle() As enuLineStyle, _
                                        anLineWidth() As Short _
                                        )
        Dim fX(,) As Single
        Dim fY(,) As Single
        Dim anLineStart() As Integer = Nothing
        Dim nLineIndex As Integer
        Dim nMaxPoints As Integer = -1
        Dim nPointIndex As Integer

        ' With no lines added, nothing is drawn.
        If nNumLines = 0 Then
            Exit Sub
        End If

        For nLineIndex = 0 To nNumLines - 1
            If anNumPoints(nLineIndex) > nMaxPoints Then
                nMaxPoints = anNumPoints(nLineIndex)
            End If
        Next nLineIndex

        ' VB upper bounds make each dimension one larger than the line count and the longest line;
        ' shorter lines leave their tails at zero.
        ReDim fX(nNumLines, nMaxPoints)
        ReDim fY(nNumLines, nMaxPoints)

        For nLineIndex = 0 To nNumLines - 1
            For nPointIndex = 0 To anNumPoints(nLineIndex) - 1
                fX(nLineIndex, nPointIndex) = afX(nLineIndex)(nPointIndex)
                fY(nLineIndex, nPointIndex) = afY(nLineIndex)(nPointIndex)
            Next nPointIndex
        Next nLineIndex

        ' anLineStart starts as Nothing, so this makes an all-zero array of nNumLines entries.
        ' Because the parameters are ByVal, the trimmed anNumPoints and anStyleIndex are new
        ' arrays local to this call, and the caller's arrays stay as they were.
        ReDim Preserve anLineStart(nNumLines - 1)
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)

        Call oPlot.PlotPriceMultiPolyLine(fX, fY, anLineStart, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)
    End Sub
End Module
