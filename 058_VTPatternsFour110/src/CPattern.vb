' Helpers for swing-pivot pattern detection. bInitIndicators builds the true range, its moving
' average (the ATR) and the typical price; bInitializePivots seeds the pivot state at bar nStart;
' bCalculatePivots is then called once per later bar with the same ByRef state, and confirms a
' swing high or low once price reverses by fPivotSense ATRs. Pivot arrays keep the newest pivot in
' slot 0 and older ones in higher slots. bGoodPivotWidth and the anchor checks read low and high
' bar arrays laid out this way.
Imports System.Math
Imports ZenveLor

Public Class CAnchor

    ''' <summary>
    ''' Searches forward from nAnchorPoint for the first index whose high exceeds fAnchor. The lows
    ''' up to that index must never fall, and the anchor point's low bar may lie at most
    ''' nAnchorWidth bars after that index's high bar. nLAncIndex is written only on success.
    ''' </summary>
    Friend Shared Function bGoodLongAnchor(ByVal anLowBar As Integer(), ByVal afLow As Single(), ByVal anHighBar As Integer(), ByVal afHigh As Single(), ByVal fAnchor As Single, ByVal nAnchorWidth As Integer, ByVal nAnchorPoint As Integer, ByRef nLAncIndex As Integer) As Boolean
        Dim nMax As Integer
        Dim nCtr As Integer
        Dim nAncIndex As Integer

        nMax = anLowBar.Length
        nAncIndex = 0

        For nCtr = nAnchorPoint To nMax - 1
            If afHigh(nCtr) > fAnchor Then
                nAncIndex = nCtr
                Exit For
            End If
        Next

        ' An index of 0 counts as not found, so no search, or no high above fAnchor, returns
        ' False.
        If nAncIndex = 0 Then Return False

        For nCtr = nAnchorPoint + 1 To nAncIndex
            If afLow(nCtr) < afLow(nCtr - 1) Then Return False
        Next

        If (anLowBar(nAnchorPoint) - anHighBar(nAncIndex)) > nAnchorWidth Then Return False

        nLAncIndex = nAncIndex

        Return True
    End Function

    ''' <summary>
    ''' Mirror of bGoodLongAnchor: the first low below fAnchor, highs that never rise up to it, and
    ''' the same width limit between the high bar and the low bar.
    ''' </summary>
    Friend Shared Function bGoodShortAnchor(ByVal anLowBar As Integer(), ByVal afLow As Single(), ByVal anHighBar As Integer(), ByVal afHigh As Single(), ByVal fAnchor As Single, ByVal nAnchorWidth As Integer, ByVal nAnchorPoint As Integer, ByRef nSAncIndex As Integer) As Boolean
        Dim nMax As Integer
        Dim nCtr As Integer
        Dim nAncIndex As Integer

        nMax = anLowBar.Length
        nAncIndex = 0

        For nCtr = nAnchorPoint To nMax - 1
            If afLow(nCtr) < fAnchor Then
                nAncIndex = nCtr
                Exit For
            End If
        Next

        If nAncIndex = 0 Then Return False

        For nCtr = nAnchorPoint + 1 To nAncIndex
            If afHigh(nCtr) > afHigh(nCtr - 1) Then Return False
        Next

        If (anHighBar(nAnchorPoint) - anLowBar(nAncIndex)) > nAnchorWidth Then Return False

        nSAncIndex = nAncIndex

        Return True
    End Function

    ''' <summary>
    ''' Each same-slot low and high must be more than nWidth bars apart, and so must each
    ''' neighbouring pair across slots. For example, low bars {20, 10}, high bars {15, 5} and nWidth
    ''' 3 give gaps 5, 5 and then |10 - 15| = 5, so True.
    ''' </summary>
    Friend Shared Function bGoodPivotWidth(ByVal anLowBar As Integer(), ByVal anHighBar As Integer(), ByVal nRec As Integer, ByVal nWidth As Integer, ByVal nPivotCount As Integer) As Boolean
        Dim nCtr As Integer
        Dim bSuccess As Boolean

        bSuccess = True
        For nCtr = 0 To nPivotCount - 1
            bSuccess = bSuccess And (Abs(anLowBar(nCtr) - anHighBar(nCtr)) > nWidth)
        Next
        ' When the newest low follows the newest high, low n is paired with high n - 1; otherwise
        ' high n is paired with low n - 1.
        If anLowBar(0) > anHighBar(0) Then
            For nCtr = 1 To nPivotCount - 1
                bSuccess = bSuccess And (Abs(anLowBar(nCtr) - anHighBar(nCtr - 1)) > nWidth)
            Next
        Else
            For nCtr = 1 To nPivotCount - 1
                bSuccess = bSuccess And (Abs(anHighBar(nCtr) - anLowBar(nCtr - 1)) > nWidth)
            Next
        End If

        Return bSuccess
    End Function

End Class

Public Class CInitPat
    '------------------------------------------------------------------------------'
    'Initialize indicators                                                         '
    ' Input:                                                                       '
    '    afClose() As Single - Close array                                         '
    ' Output:                                                                      '
    '    None                                                                      '
    'Return value: True - success                                                  '
    '------------------------------------------------------------------------------'
    Friend Shared Function bInitIndicators(ByRef afHigh As Single(), ByRef afLow As Single(), ByRef afClose As Single(), ByRef afTR As Single(), ByRef afATR As Single(), ByRef afTypicalPrice As Single(), ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal nStart As Integer, ByVal nATRPeriods As Integer, ByVal oIndicators As CIndicatorLibBase) As Boolean
        Dim bSuccess As Boolean
        Dim nRec As Integer

        'init local
        bSuccess = True

        ' All three indicators are computed even after one fails; any failure makes the result
        ' False.
        If (oIndicators.indTrueRange(nStartRec, nNumRec, afHigh, afLow, afClose, afTR) = False) Then
            bSuccess = False
        End If

        If (oIndicators.indSimpleMovAvg(nStartRec, nNumRec, afTR, nATRPeriods, afATR) = False) Then
            bSuccess = False
        End If

        If (oIndicators.indTypicalPrice(nStartRec, nNumRec, afHigh, afLow, afClose, afTypicalPrice) = False) Then
            bSuccess = False
        End If

        'ATR insertion
        For nRec = 0 To nStart - 1
            ' ATR values before nStart are zeroed.
            afATR(nRec) = 0
        Next

        Return (bSuccess)
    End Function
End Class

Public Class CPivots

    Friend Shared Function bInitializePivots(ByRef afHigh As Single(), ByRef afLow As Single(), ByRef afClose As Single(), ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar As Integer(), ByRef afLowPivot As Single(),
                                               ByRef anHighBar As Integer(), ByRef afHighPivot As Single(), ByRef bSignalOK As Boolean, ByVal PivotCount As Integer, ByVal nStart As Integer) As Boolean
        Dim nCtr As Integer
        Dim bSuccess As Boolean

        ' All slots point at nStart, so bCalculatePivots returns False until real pivots
        ' have pushed these seeds out of the last two slots.
        For nCtr = 0 To PivotCount - 1
            afHighPivot(nCtr) = afClose(nStart)
            afLowPivot(nCtr) = afClose(nStart)
            anLowBar(nCtr) = nStart
            anHighBar(nCtr) = nStart
        Next
        ' Reads bar nStart - 1, so nStart must be at least 1. A higher high than the previous bar
        ' starts an up swing that tracks a candidate high; otherwise a down swing tracks a
        ' candidate low.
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
        Return (bSuccess)
    End Function

    ''' <summary>
    ''' Advances the swing by one bar. Returns True only once the last two slots of both bar arrays
    ''' differ, that is, after real pivots have replaced the seeds. bSignalOK is only ever set to
    ''' True here.
    ''' </summary>
    Friend Shared Function bCalculatePivots(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByRef afMeasure As Single(), ByVal nRec As Integer,
                                            ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar As Integer(), ByRef afLowPivot As Single(), ByRef anHighBar As Integer(), ByRef afHighPivot As Single(), ByVal fPivotSense As Single, ByRef bSignalOK As Boolean, ByRef afATR As Single()) As Boolean
        Dim nCtr As Integer
        Dim nMaxPivots As Integer
        Dim bSuccess As Boolean

        nMaxPivots = afLowPivot.Length
        bSuccess = False
        If nPivotType > 0 Then
            ' A new extreme moves the candidate high forward instead of confirming it.
            If fHigh > fNewPivot Then
                fNewPivot = fHigh
                nNewPivotBar = nRec
            ElseIf afMeasure(nRec) < (afMeasure(nNewPivotBar) - (fPivotSense * afATR(nRec))) Then
                ' The candidate becomes a confirmed high once the measure falls more than
                ' fPivotSense ATRs below its value at the candidate bar. For example, a measure of
                ' 100 with fPivotSense 2 and ATR 1.5 confirms below 97. Older pivots shift up one
                ' slot and the oldest is dropped.
                For nCtr = nMaxPivots - 1 To 1 Step -1
                    afHighPivot(nCtr) = afHighPivot(nCtr - 1)
                    anHighBar(nCtr) = anHighBar(nCtr - 1)
                Next
                afHighPivot(0) = fNewPivot
                anHighBar(0) = nNewPivotBar
                ' The swing turns down, and this bar's low becomes the new candidate low.
                nPivotType = -1
                fNewPivot = fLow
                nNewPivotBar = nRec
                bSignalOK = True
            End If
        ElseIf nPivotType < 0 Then
            If fLow < fNewPivot Then
                fNewPivot = fLow
                nNewPivotBar = nRec
            ElseIf afMeasure(nRec) > (afMeasure(nNewPivotBar) + (fPivotSense * afATR(nRec))) Then
                ' A rise beyond the threshold confirms the low in the same way and turns the swing
                ' up.
                For nCtr = nMaxPivots - 1 To 1 Step -1
                    afLowPivot(nCtr) = afLowPivot(nCtr - 1)
                    anLowBar(nCtr) = anLowBar(nCtr - 1)
                Next
                afLowPivot(0) = fNewPivot
                anLowBar(0) = nNewPivotBar
                nPivotType = 1
                fNewPivot = fHigh
                nNewPivotBar = nRec
                bSignalOK = True
            End If
        End If

        'Ensure that pivots have formed before any signals are given
        If (anLowBar(nMaxPivots - 1) <> anLowBar(nMaxPivots - 2)) And (anHighBar(nMaxPivots - 1) <> anHighBar(nMaxPivots - 2)) Then
            bSuccess = True
        End If

        Return (bSuccess)
    End Function
End Class
