Public Class CDevPivots

    ''' <summary>
    ''' Advances the pivot state by one bar. It returns the broken level on a flip bar and 0
    ''' otherwise. With nPivotType = 0, nothing changes.
    ''' </summary>
    Friend Shared Function bCalculateGuppyPivots(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, _
        ByRef afMeasure() As Single, ByVal nRec As Integer, _
        ByRef nPivotType As Integer, ByRef fNewPivot As Single, _
        ByRef nNewPivotBar As Integer, _
        ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, _
        ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, _
        ByRef bSignalOK As Boolean, ByRef fTarget As Single, ByRef afCBL() As Single, ByRef afCBH() As Single) As Single

        ' Find the most recent pivot bar pivot

        Dim i As Integer, bTargetHit As Boolean
        Dim nLevels As Integer = afLowPivot.Length
        Dim fTarget1 As Single

        bTargetHit = False
        If nPivotType > 0 Then

            ' Find bar durimg rising move that is prices higher than any previous bar
            If fHigh > fNewPivot Then
                fNewPivot = fHigh
                nNewPivotBar = nRec
                ' Math.Max ratchets the rising level upward only. Example: level 100 with
                ' countback 98 stays 100, and with countback 103 becomes 103.
                fTarget = Math.Max(fTarget, afCBL(nRec)) ' Save last countback low
                Return 0
            End If

            ' A bar that makes a new extreme returns above, so a flip never happens on that bar.
            If Not afMeasure(nRec) < fTarget Then
                fTarget = Math.Max(fTarget, afCBL(nRec)) ' Save last countback low
                Return 0
            End If

            ' Have a pivot bar with measure falling below last countback low, so we 
            ' record a pivot, then change to a falling measure and save the pivot bar
            For i = nLevels - 1 To 1 Step -1
                afHighPivot(i) = afHighPivot(i - 1)
                anHighBar(i) = anHighBar(i - 1)
            Next i
            afHighPivot(0) = fNewPivot
            anHighBar(0) = nNewPivotBar
            nPivotType = -1
            fNewPivot = fLow
            nNewPivotBar = nRec
            bSignalOK = True

            ' The broken level is returned, while fTarget restarts from the opposite countback at
            ' this bar.
            fTarget1 = fTarget
            fTarget = afCBH(nRec)
            Return fTarget1

        ElseIf nPivotType < 0 Then

            ' Find bar durimg falling move that is prices lower than any previous bar
            If fLow < fNewPivot Then
                fNewPivot = fLow
                nNewPivotBar = nRec
                ' Math.Min ratchets the falling level downward only.
                fTarget = Math.Min(fTarget, afCBH(nRec)) ' Save last countback high
                Return 0
            End If

            If Not afMeasure(nRec) > fTarget Then
                fTarget = Math.Min(fTarget, afCBH(nRec)) ' Save last countback high
                Return 0
            End If

            ' Have a pivot bar with measure rising above last countback high, so we 
            ' record a pivot, then change to a rising measure and save the pivot bar
            For i = nLevels - 1 To 1 Step -1
                afLowPivot(i) = afLowPivot(i - 1)
                anLowBar(i) = anLowBar(i - 1)
            Next i
            afLowPivot(0) = fNewPivot
            anLowBar(0) = nNewPivotBar
            nPivotType = 1
            fNewPivot = fHigh
            nNewPivotBar = nRec
            bSignalOK = True

            fTarget1 = fTarget
            fTarget = afCBL(nRec)
            Return fTarget1
        End If
    End Function
End Class
