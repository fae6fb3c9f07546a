''' <summary>
''' Tracks confirmed swing highs and lows for a bar series and finds one lying near a given price.
''' bInitializePivots seeds the shared arrays and the direction state at a start bar.
''' bCalculatePivots is then called once per later bar, in ascending order, to extend the pending
''' pivot or confirm it when the measure reverses by fPivotSense ATRs. Confirmed pivots sit in
''' parallel price and bar arrays, with slot 0 the newest. nFindPivots scans those arrays for a
''' level.
''' </summary>
Public Class CPivots
    Friend Shared Function bInitializePivots(ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef nPivotType As Int32, _
        ByRef fNewPivot As Single, ByRef nNewPivotBar As Int32, ByRef anLowBar() As Int32, ByRef afLowPivot() As Single, _
        ByRef anHighBar() As Int32, ByRef afHighPivot() As Single, _
        ByRef bSignalOK As Boolean, ByVal PivotCount As Int32, ByVal nStart As Int32) As Boolean

        'initialize pivots
        Dim nPivot As Int32
        ' Every slot starts at the start bar's close and bar, so unfilled slots hold a real price
        ' and never look older than nStart.
        For nPivot = 0 To PivotCount - 1
            afHighPivot(nPivot) = afClose(nStart)
            afLowPivot(nPivot) = afClose(nStart)
            anLowBar(nPivot) = nStart
            anHighBar(nPivot) = nStart
        Next nPivot

        'initialize starting pivot type and new pivot
        If afHigh(nStart) > afHigh(nStart - 1) Then
            nPivotType = 1
            anLowBar(0) = nStart
            afLowPivot(0) = afLow(nStart)
            fNewPivot = afHigh(nStart)
            nNewPivotBar = nStart
        Else
            nPivotType = -1
            anHighBar(0) = nStart
            afHighPivot(0) = afHigh(nStart)
            fNewPivot = afLow(nStart)
            nNewPivotBar = nStart
        End If

        'initialize bSignalOK variable
        bSignalOK = False

    End Function

    Friend Shared Function bCalculatePivots(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByRef afMeasure() As Single, ByVal nRec As Int32, _
        ByRef nPivotType As Int32, ByRef fNewPivot As Single, ByRef nNewPivotBar As Int32, ByRef anLowBar() As Int32, ByRef afLowPivot() As Single, _
        ByRef anHighBar() As Int32, ByRef afHighPivot() As Single, _
        ByVal fPivotSense As Single, ByRef bSignalOK As Boolean, ByRef afATR() As Single) As Boolean

        'get pivots
        Dim nPivot As Int32
        Dim PivotCount As Int32 = afLowPivot.Length
        Dim bPivotsChanged As Boolean = False

        'check for new pivot
        If nPivotType > 0 Then
            ' While rising, a higher high only moves the candidate. Because of the ElseIf, a bar
            ' that sets a new high cannot also confirm the reversal.
            If fHigh > fNewPivot Then
                fNewPivot = fHigh
                nNewPivotBar = nRec
            ElseIf afMeasure(nRec) < afMeasure(nNewPivotBar) - (fPivotSense * afATR(nRec)) Then
                ' Shifting from the oldest slot down moves each value before it is overwritten,
                ' and the oldest pivot drops off.
                For nPivot = PivotCount - 1 To 1 Step -1
                    afHighPivot(nPivot) = afHighPivot(nPivot - 1)
                    anHighBar(nPivot) = anHighBar(nPivot - 1)
                Next nPivot
                afHighPivot(0) = fNewPivot
                anHighBar(0) = nNewPivotBar
                ' After a confirmed high the search flips to a low, seeded with this bar's low.
                nPivotType = -1
                fNewPivot = fLow
                nNewPivotBar = nRec
                bSignalOK = True
            End If
        ElseIf nPivotType < 0 Then
            If fLow < fNewPivot Then
                fNewPivot = fLow
                nNewPivotBar = nRec
            ElseIf afMeasure(nRec) > afMeasure(nNewPivotBar) + (fPivotSense * afATR(nRec)) Then
                For nPivot = PivotCount - 1 To 1 Step -1
                    afLowPivot(nPivot) = afLowPivot(nPivot - 1)
                    anLowBar(nPivot) = anLowBar(nPivot - 1)
                Next nPivot
                afLowPivot(0) = fNewPivot
                anLowBar(0) = nNewPivotBar
                nPivotType = 1
                fNewPivot = fHigh
                nNewPivotBar = nRec
                bSignalOK = True
            End If
        End If

        'check if pivots changed
        If anLowBar(PivotCount - 1) <> anLowBar(PivotCount - 2) And anHighBar(PivotCount - 1) <> anHighBar(PivotCount - 2) Then
            bPivotsChanged = True
        End If

        Return bPivotsChanged
    End Function

    ''' <summary>
    ''' Returns the bar of the first pivot, newest first and high before low at each slot, lying
    ''' strictly within fCushion of fLevel, and stores its price in fFoundPivot. Slots 0 to
    ''' nPivotCount - 1 are scanned. If nothing matches, it returns -1 and leaves fFoundPivot
    ''' unchanged.
    ''' </summary>
    Friend Shared Function nFindPivots(ByVal nRec As Int32, ByVal fLevel As Single, ByRef afLowPivot() As Single, ByRef afHighPivot() As Single, _
        ByRef anLowBar() As Int32, ByRef anHighBar() As Int32, ByVal fCushion As Single, ByVal nLookback As Int32, ByVal nPivotCount As Int32, _
          ByRef fFoundPivot As Single) As Int32

        Dim nBar As Int32 = 0, bPivotFound As Boolean = False
        Dim nReturnBar As Int32 = -1
        While nBar < nPivotCount And Not bPivotFound
            If afHighPivot(nBar) < fLevel + fCushion And afHighPivot(nBar) > fLevel - fCushion Then
                nReturnBar = anHighBar(nBar)
                fFoundPivot = afHighPivot(nBar)
                bPivotFound = True 'exit while loop
            ElseIf afLowPivot(nBar) < fLevel + fCushion And afLowPivot(nBar) > fLevel - fCushion Then
                nReturnBar = anLowBar(nBar)
                fFoundPivot = afLowPivot(nBar)
                bPivotFound = True 'exit while loop
            ElseIf anLowBar(nBar) < nRec - nLookback And anHighBar(nBar) < nRec - nLookback Then
                bPivotFound = True
            End If
            nBar = nBar + 1
        End While

        Return nReturnBar

    End Function

End Class
