Public Class CPivots


#Region "Private Code"
  
    ''' <summary>
    ''' Seeds the pivot history at bar nStart. nStart must be at least 1 because the previous bar's
    ''' high is read, and every array needs at least PivotCount slots.
    ''' </summary>
    Friend Shared Function bInitializePivots( _
        ByRef afHigh As Single(), _
        ByRef afLow As Single(), _
        ByRef afClose As Single(), _
        ByRef nPivotType As Integer, _
        ByRef fNewPivot As Single, _
        ByRef nNewPivotBar As Integer, _
        ByRef anLowBar As Integer(), _
        ByRef afLowPivot As Single(), _
        ByRef anHighBar As Integer(), _
        ByRef afHighPivot As Single(), _
        ByRef bSignalOK As Boolean, _
        ByVal PivotCount As Integer, _
        ByVal nStart As Integer) As Boolean

        ' Initialize the pivot arrays.
        For i As Integer = 0 To PivotCount - 1
            afHighPivot(i) = afClose(nStart)
            afLowPivot(i) = afClose(nStart)
            anLowBar(i) = nStart
            anHighBar(i) = nStart
        Next i

        ' A higher high than the previous bar starts the search for a high and records this bar's
        ' low as the latest low. An equal or lower high starts the search for a low.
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

        bSignalOK = False


    End Function

    ''' <summary>
    ''' Processes one bar. Slot 0 holds the most recent confirmed pivot. The low arrays set the slot
    ''' count, which must be at least two, and the high arrays need as many slots.
    ''' </summary>
    Friend Shared Function bCalculatePivots( _
        ByVal fHigh As Single, _
        ByVal fLow As Single, _
        ByVal fClose As Single, _
        ByRef afMeasure As Single(), _
        ByVal nRec As Integer, _
        ByRef nPivotType As Integer, _
        ByRef fNewPivot As Single, _
        ByRef nNewPivotBar As Integer, _
        ByRef anLowBar As Integer(), _
        ByRef afLowPivot As Single(), _
        ByRef anHighBar As Integer(), _
        ByRef afHighPivot As Single(), _
        ByVal fPivotSense As Single, _
        ByRef bSignalOK As Boolean, _
        ByRef afATR As Single()) As Boolean

        ' Calculate the current pivots.
        Dim nPivotCount As Integer = afLowPivot.Length

        bCalculatePivots = False

        ' If we are looking for a high, then see if any of these conditions
        ' have occured.
        If nPivotType > 0 Then
            ' A new extreme only moves the candidate, so the reversal test runs only on bars that
            ' do not extend it. For example, a measure of 105 at the candidate bar, sense 2 and
            ' ATR 1.5 confirm a high once the measure falls below 102.
            If fHigh > fNewPivot Then
                ' If we have a new high, save it.
                fNewPivot = fHigh
                nNewPivotBar = nRec
            ElseIf afMeasure(nRec) < (afMeasure(nNewPivotBar) - (fPivotSense * afATR(nRec))) Then
                ' The indicator has dropped enough to declare a High.
                For i As Integer = nPivotCount - 1 To 1 Step -1
                    ' Drop the oldest pivot High - Save the most recent High.
                    afHighPivot(i) = afHighPivot(i - 1)
                    anHighBar(i) = anHighBar(i - 1)
                Next i
                ' Save the most recent High.
                afHighPivot(0) = fNewPivot
                anHighBar(0) = nNewPivotBar

                ' Reset Pivot data.
                nPivotType = -1
                ' After a high is confirmed, the search for a low starts from this bar's low.
                fNewPivot = fLow
                nNewPivotBar = nRec
                bSignalOK = True
            End If
            ' If we are looking for a low, then see if any of these conditions
            ' have occured.
        ElseIf nPivotType < 0 Then
            If fLow < fNewPivot Then
                ' If we have a new low, save it.
                fNewPivot = fLow
                nNewPivotBar = nRec
            ElseIf afMeasure(nRec) > (afMeasure(nNewPivotBar) + (fPivotSense * afATR(nRec))) Then
                ' The indicator has risen enough to declare a Low.
                For i As Integer = nPivotCount - 1 To 1 Step -1
                    ' Drop the oldest pivot Low - Save the most recent Low.
                    afLowPivot(i) = afLowPivot(i - 1)
                    anLowBar(i) = anLowBar(i - 1)
                Next i
                ' Save the most recent Low.
                afLowPivot(0) = fNewPivot
                anLowBar(0) = nNewPivotBar

                ' Reset Pivot data.
                nPivotType = 1
                fNewPivot = fHigh
                nNewPivotBar = nRec
                bSignalOK = True
            End If
        End If
        ' See if we can consider the pivot arrays sorted.
        If anLowBar(nPivotCount - 1) <> anLowBar(nPivotCount - 2) And anHighBar(nPivotCount - 1) <> anHighBar(nPivotCount - 2) Then
            ' True only when the two oldest slots on both sides hold different bars. Right after
            ' seeding, they all share nStart.
            bCalculatePivots = True
        End If


    End Function

    ''' <summary>
    ''' Scans from slot 0 and returns the bar of the first pivot strictly within fCushion of fLevel,
    ''' checking the high before the low in each slot. Returns -1 and leaves fFoundPivot unchanged
    ''' when nothing matches, or when both pivots in a slot are older than nRec - nLookback.
    ''' </summary>
    Friend Shared Function nFindPivots( _
        ByVal nRec As Integer, _
        ByVal fLevel As Single, _
        ByRef afLowPivot As Single(), _
        ByRef afHighPivot As Single(), _
        ByRef anLowBar As Integer(), _
        ByRef anHighBar As Integer(), _
        ByVal fCushion As Single, _
        ByVal nLookback As Integer, _
        ByVal nPivotCount As Integer, _
        ByRef fFoundPivot As Single) As Integer

        Dim i As Integer = 0
        Dim bFound As Boolean = False
        Dim nFoundPivotBar As Integer = -1

        ' Scan the pivot array for pivots that match the feature prameters (prices and bar times).
        Do While i < nPivotCount And bFound = False
            ' Search the High array for pivots.
            If afHighPivot(i) < (fLevel + fCushion) And afHighPivot(i) > (fLevel - fCushion) Then
                ' A match is found at the High array.
                nFoundPivotBar = anHighBar(i)
                ' With level 100 and cushion 0.5, only prices above 99.5 and below 100.5 match.
                fFoundPivot = afHighPivot(i)
                bFound = True
            ElseIf afLowPivot(i) < (fLevel + fCushion) And afLowPivot(i) > (fLevel - fCushion) Then
                ' A match is found at the Low array.
                nFoundPivotBar = anLowBar(i)
                fFoundPivot = afLowPivot(i)
                bFound = True
            ElseIf anLowBar(i) < (nRec - nLookback) And anHighBar(i) < (nRec - nLookback) Then
                ' The pivots are not close enough to be used anymore.
                bFound = True
            End If
            i = i + 1
        Loop
        ' Return the results.
        Return nFoundPivotBar

    End Function

#End Region

End Class
