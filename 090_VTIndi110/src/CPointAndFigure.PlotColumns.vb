' Draws precomputed point-and-figure columns as X and O glyphs in a separate pane. Each column's
' place comes from PNFWidthAndOffset. The vertical range covers the lowest and highest boxes
' across all columns and is set by PlotPNFScale, which fills the afMin/afMax bounds that every
' drawing call takes.
Imports ZenveLor

Partial Public NotInheritable Class CPointAndFigure

    ''' <summary>
    ''' Draws the point-and-figure columns in the indicator's own pane, on the box-number scale that
    ''' PlotPNFScale sets up: each column spans its share of the price bars, a rising column as an X
    ''' (line 0) and a falling column as an O (line 1) in every box from its lowest to its highest.
    ''' </summary>
    Private Sub PlotPNF(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase,
                        ByVal nAlignPriceNdx As Integer, ByVal nAlignPNFNdx As Integer,
                        ByVal atColumns() As CPNFColumn, ByVal nNumColumns As Integer, ByVal atBoxes() As CPNFBox, ByVal nNumBoxes As Integer,
                        ByVal afLowHigh()() As Single, ByVal fBoxMultiplier As Single)
        Dim nPNFColWidth As Integer, nPNFOffset As Integer
        Dim afMin() As Single = Nothing, afMax() As Single = Nothing
        Dim anMinMaxBox() As Integer = {Integer.MaxValue, Integer.MinValue}

        ' With no columns or no records to plot, the method returns before any scale is set or any
        ' line is drawn.
        If nNumColumns <= 0 OrElse nNumRec <= 0 Then Exit Sub
        PNFWidthAndOffset(nNumColumns, nAlignPriceNdx, nAlignPNFNdx, nNumRec, nPNFColWidth, nPNFOffset)
        ' A width of at least 1 keeps columns from stacking on one start record.
        If nPNFColWidth < 1 Then nPNFColWidth = 1
        ' The pair starts at MaxValue/MinValue, so after the loop it holds the lowest low box and
        ' the highest high box of any column.
        For nColumn As Integer = 0 To nNumColumns - 1
            anMinMaxBox(0) = Math.Min(anMinMaxBox(0), atColumns(nColumn).anBox(mnLOW))
            anMinMaxBox(1) = Math.Max(anMinMaxBox(1), atColumns(nColumn).anBox(mnHIGH))
        Next
        PlotPNFScale(nStartRec, nNumRec, oPlot, atColumns, nNumColumns, anMinMaxBox, afMin, afMax, nPNFColWidth, nPNFOffset, False, fBoxMultiplier)

        For nColumn As Integer = 0 To nNumColumns - 1
            Dim tColumn As CPNFColumn = atColumns(nColumn)
            Dim nLeft As Integer = nPNFOffset + nColumn * nPNFColWidth
            ' The right edge is clipped to the last plotted record. With offset 0 and width 3,
            ' column 2 spans records 6 to 8.
            Dim nRight As Integer = Math.Min(nLeft + nPNFColWidth - 1, nStartRec + nNumRec - 1)
            ' Integer division gives the centre record, for example (6 + 8) \ 2 = 7. Only the O
            ' glyph uses it.
            Dim nMiddle As Integer = (nLeft + nRight) \ 2
            Dim nLine As Integer = If(tColumn.nDirection = enuDirection.enuDirectionUp, 0, 1)
            For nBox As Integer = tColumn.anBox(mnLOW) To tColumn.anBox(mnHIGH)
                If tColumn.nDirection = enuDirection.enuDirectionUp Then
                    ' An X is two crossing diagonals that span the box from nBox to nBox + 1.
                    oPlot.PlotFullLine(nLeft, nBox, nRight, nBox + 1, manLineColor(nLine), manLineStyle(nLine), manLineWidth(nLine), afMin, afMax)
                    oPlot.PlotFullLine(nLeft, nBox + 1, nRight, nBox, manLineColor(nLine), manLineStyle(nLine), manLineWidth(nLine), afMin, afMax)
                Else
                    ' An O is a diamond of four segments through the box's vertical midpoint and
                    ' the column's middle record.
                    oPlot.PlotFullLine(nLeft, nBox + 0.5F, nMiddle, nBox + 1, manLineColor(nLine), manLineStyle(nLine), manLineWidth(nLine), afMin, afMax)
                    oPlot.PlotFullLine(nMiddle, nBox + 1, nRight, nBox + 0.5F, manLineColor(nLine), manLineStyle(nLine), manLineWidth(nLine), afMin, afMax)
                    oPlot.PlotFullLine(nRight, nBox + 0.5F, nMiddle, nBox, manLineColor(nLine), manLineStyle(nLine), manLineWidth(nLine), afMin, afMax)
                    oPlot.PlotFullLine(nMiddle, nBox, nLeft, nBox + 0.5F, manLineColor(nLine), manLineStyle(nLine), manLineWidth(nLine), afMin, afMax)
                End If
            Next
        Next
    End Sub

End Class
