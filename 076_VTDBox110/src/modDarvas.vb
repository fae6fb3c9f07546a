Option Strict On
Option Explicit On

Imports ZenveLor

Friend Module modDarvas

    ''' <summary>
    ''' Darvas boxes over records lStartRec to lStartRec + lNumRec - 1; every output array is indexed
    ''' by record. A top is a high that the next nBoxSize bars do not exceed. The bottom is then the
    ''' lowest low after the top that the next nBoxSize bars do not undercut while the top holds; a
    ''' new high above the top first starts the search again. From the bar after that the box is
    ''' complete: abCompleteBox is True and afTops, afBottoms and alBoxLeft (the bar of the top) hold
    ''' it, up to and including the bar that breaks out of it, by the close (bCloseBreakout,
    ''' bCloseBetween) or else by the high above the top or the low below the bottom. The search for
    ''' the next top starts on that bar. Other bars carry the last complete box, and before the first
    ''' box the bar's own high, low and record.
    ''' </summary>
    Friend Function indDarvas(ByVal oDP As INSDP, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bCloseBreakout As Boolean, ByVal bCloseBetween As Boolean, ByVal nBoxSize As Short, _
                              ByRef afTops() As Single, ByRef afBottoms() As Single, ByRef alBoxLeft() As Integer, ByRef abCompleteBox() As Boolean) As Boolean
        Dim afHigh() As Single, afLow() As Single, afClose() As Single
        Dim nState As Integer          '0 seeking the top, 1 seeking the bottom, 2 complete box
        Dim fTop As Single, fBottom As Single
        Dim lTopRec As Integer, lBottomRec As Integer
        Dim fBoxTop As Single, fBoxBottom As Single, lBoxLeft As Integer, bBox As Boolean
        Dim lRec As Integer, lIdx As Integer

        If oDP Is Nothing OrElse lStartRec < 0 OrElse lNumRec <= 0 OrElse nBoxSize < 1 Then Return False
        afHigh = oDP.ArrHigh : afLow = oDP.ArrLow : afClose = oDP.ArrClose
        If afClose Is Nothing OrElse afClose.Length < lStartRec + lNumRec Then Return False

        ReDim afTops(lStartRec + lNumRec - 1), afBottoms(lStartRec + lNumRec - 1)
        ReDim alBoxLeft(lStartRec + lNumRec - 1), abCompleteBox(lStartRec + lNumRec - 1)

        fTop = afHigh(lStartRec) : lTopRec = lStartRec
        For lRec = lStartRec To lStartRec + lNumRec - 1
            If bBox Then
                afTops(lRec) = fBoxTop : afBottoms(lRec) = fBoxBottom : alBoxLeft(lRec) = lBoxLeft
            Else
                afTops(lRec) = afHigh(lRec) : afBottoms(lRec) = afLow(lRec) : alBoxLeft(lRec) = lRec
            End If

            If nState = 2 Then
                abCompleteBox(lRec) = True
                If If(bCloseBreakout, afClose(lRec), afHigh(lRec)) > fBoxTop OrElse If(bCloseBetween, afClose(lRec), afLow(lRec)) < fBoxBottom Then
                    nState = 0 : fTop = afHigh(lRec) : lTopRec = lRec
                End If
                Continue For
            End If

            If afHigh(lRec) > fTop Then
                nState = 0 : fTop = afHigh(lRec) : lTopRec = lRec
            ElseIf nState = 0 AndAlso lRec - lTopRec >= nBoxSize Then
                nState = 1 : lBottomRec = lTopRec + 1
                For lIdx = lTopRec + 1 To lRec
                    If afLow(lIdx) < afLow(lBottomRec) Then lBottomRec = lIdx
                Next lIdx
                fBottom = afLow(lBottomRec)
            ElseIf nState = 1 AndAlso afLow(lRec) < fBottom Then
                fBottom = afLow(lRec) : lBottomRec = lRec
            End If

            If nState = 1 AndAlso lRec - lBottomRec >= nBoxSize Then
                nState = 2 : fBoxTop = fTop : fBoxBottom = fBottom : lBoxLeft = lTopRec : bBox = True
            End If
        Next lRec

        Return True
    End Function

End Module
