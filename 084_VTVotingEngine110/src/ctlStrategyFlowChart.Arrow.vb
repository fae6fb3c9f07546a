''' <summary>The arrowhead at the end of a block's connecting line (ctlStrategyFlowChart's painting).</summary>
Partial Class ctlStrategyFlowChart

    ''' <summary>
    ''' Draws the head of the line DrawConnectingLine ends at (nPosX2, nPosY), pointing right into
    ''' the block it connects to; its size follows the zoom as the signal arrows do.
    ''' </summary>
    Private Sub DrawArrow(ByVal oBlock As ctlBlock, ByVal oGraphics As Graphics, ByVal oPen As Pen, _
                          ByVal nPosX1 As Integer, ByVal nPosX2 As Integer, ByVal nPosY As Integer)
        Dim nSize As Integer = mnZoomInCount + 5
        Dim aHead() As Point = {New Point(nPosX2, nPosY), New Point(nPosX2 - nSize, nPosY - nSize \ 2), New Point(nPosX2 - nSize, nPosY + nSize \ 2)}
        Using oBrush As New SolidBrush(oPen.Color)
            oGraphics.FillPolygon(oBrush, aHead)
        End Using
    End Sub

End Class
