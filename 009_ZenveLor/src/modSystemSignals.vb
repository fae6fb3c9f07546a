Option Strict On
Option Explicit On

''' <summary>
''' Signal timing shared by the system plug-ins (033's volume price trend systems, 073). The
''' zigzag arrays are per bar: entry [bar] is the record of the latest peak (valley) known at that
''' bar, -1 before the first, so a pivot is known from the bar where the entry changes.
''' </summary>
Public Module modSystemSignals

    ''' <summary>
    ''' A long signal on each bar from lStartRec + 1 to lEndRec where afFast moves from at or below
    ''' afSlow to above it, a short signal where it moves from at or above to below.
    ''' </summary>
    Public Sub CrossoverSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afFast() As Single, ByVal afSlow() As Single, ByVal oSignals As IOTSignals)
        For nRec As Integer = lStartRec + 1 To lEndRec
            If afFast(nRec) > afSlow(nRec) AndAlso afFast(nRec - 1) <= afSlow(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
            ElseIf afFast(nRec) < afSlow(nRec) AndAlso afFast(nRec - 1) >= afSlow(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' A long signal where afIndicator crosses above afUpperBound, a short signal where it crosses
    ''' below the lower bound, which is -afUpperBound.
    ''' </summary>
    Public Sub TrendSignalsWithBounds(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afUpperBound() As Single, ByVal afIndicator() As Single, ByVal oSignals As IOTSignals)
        For nRec As Integer = lStartRec + 1 To lEndRec
            If afIndicator(nRec) > afUpperBound(nRec) AndAlso afIndicator(nRec - 1) <= afUpperBound(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
            ElseIf afIndicator(nRec) < -afUpperBound(nRec) AndAlso afIndicator(nRec - 1) >= -afUpperBound(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' A short signal on the bar where a zigzag peak at or after lStartRec becomes known, if the
    ''' indicator at the peak lies above the upper bound; a long signal for a valley below the lower
    ''' bound. A pivot less than nMinPeriods bars (by TBO) after the pivot before it is rejected.
    ''' With bPlot each accepted pivot is joined to the pivot before it with line nLineIndex.
    ''' </summary>
    Public Sub PeakSignalsUsingZigZag(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afIndicator() As Single, ByVal alTBO() As Integer,
                                      ByVal afUpperBound() As Single, ByVal afLowerBound() As Single, ByVal nMinPeriods As Integer,
                                      ByVal alPeaks() As Integer, ByVal alValleys() As Integer, ByVal oSignals As IOTSignals,
                                      ByVal bPlot As Boolean, ByVal oPlot As IOTSystemPlot, ByVal afBottoms() As Single, ByVal afTops() As Single,
                                      ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short, ByVal nLineIndex As Integer)
        Dim nLastPivot As Integer = -1
        Dim nPivot As Integer
        Dim bPeak As Boolean

        For nRec As Integer = Math.Max(lStartRec, 1) To lEndRec
            For Each bPeak In New Boolean() {True, False}
                Dim alPivots() As Integer = If(bPeak, alPeaks, alValleys)
                nPivot = alPivots(nRec)
                If nPivot < 0 OrElse nPivot = alPivots(nRec - 1) Then Continue For
                If nPivot >= lStartRec AndAlso (nLastPivot < 0 OrElse alTBO(nPivot) - alTBO(nLastPivot) >= nMinPeriods) AndAlso
                   If(bPeak, afIndicator(nPivot) > afUpperBound(nPivot), afIndicator(nPivot) < afLowerBound(nPivot)) Then
                    oSignals.AddSignal(If(bPeak, enuSignals.enuSignalsShort, enuSignals.enuSignalsLong), nRec)
                    If bPlot AndAlso nLastPivot >= 0 Then
                        oPlot.PlotFullLine(nLastPivot, afIndicator(nLastPivot), nPivot, afIndicator(nPivot), anColor(nLineIndex), anStyle(nLineIndex), anWidth(nLineIndex), afBottoms, afTops)
                    End If
                End If
                nLastPivot = nPivot
            Next bPeak
        Next nRec
    End Sub

    ''' <summary>
    ''' Divergence between afPrice and afIndicator at the zigzag pivots of the indicator. When a new
    ''' peak becomes known and the price at it is above the price at the peak before while the
    ''' indicator is below, a short signal goes on that bar; a lower price low with a higher
    ''' indicator low gives a long signal. The two pivots must lie nMinPeriods to nMaxPeriods bars
    ''' apart by TBO (0 = no limit), and a signal within nLockOut bars of the last one is skipped.
    ''' With bPlot the indicator is drawn with line 0 and each divergence with line 1.
    ''' </summary>
    Public Sub GenericDivergence(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afIndicator() As Single, ByVal afPrice() As Single, ByVal alTBO() As Integer,
                                 ByVal nLockOut As Integer, ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer,
                                 ByVal alPeaks() As Integer, ByVal alValleys() As Integer, ByVal bPlot As Boolean, ByVal afBottoms() As Single, ByVal afTops() As Single,
                                 ByVal oSignals As IOTSignals, ByVal oPlot As IOTSystemPlot,
                                 ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)
        Dim nLastSignal As Integer = -1
        Dim nPivot As Integer, nPrevPivot As Integer, nSpan As Integer
        Dim bPeak As Boolean, bDiverge As Boolean

        If bPlot Then oPlot.PlotFullIndicator(lStartRec, lEndRec, afIndicator, anColor(0), anStyle(0), anWidth(0), afBottoms, afTops)
        For nRec As Integer = Math.Max(lStartRec, 1) To lEndRec
            For Each bPeak In New Boolean() {True, False}
                Dim alPivots() As Integer = If(bPeak, alPeaks, alValleys)
                nPivot = alPivots(nRec)
                nPrevPivot = alPivots(nRec - 1)
                If nPivot < 0 OrElse nPrevPivot < 0 OrElse nPivot = nPrevPivot OrElse nPrevPivot < lStartRec Then Continue For
                nSpan = alTBO(nPivot) - alTBO(nPrevPivot)
                If nSpan < nMinPeriods OrElse (nMaxPeriods > 0 AndAlso nSpan > nMaxPeriods) Then Continue For
                If bPeak Then
                    bDiverge = afPrice(nPivot) > afPrice(nPrevPivot) AndAlso afIndicator(nPivot) < afIndicator(nPrevPivot)
                Else
                    bDiverge = afPrice(nPivot) < afPrice(nPrevPivot) AndAlso afIndicator(nPivot) > afIndicator(nPrevPivot)
                End If
                If bDiverge AndAlso (nLastSignal < 0 OrElse nRec - nLastSignal > nLockOut) Then
                    oSignals.AddSignal(If(bPeak, enuSignals.enuSignalsShort, enuSignals.enuSignalsLong), nRec)
                    nLastSignal = nRec
                    If bPlot Then oPlot.PlotFullLine(nPrevPivot, afIndicator(nPrevPivot), nPivot, afIndicator(nPivot), anColor(1), anStyle(1), anWidth(1), afBottoms, afTops)
                End If
            Next bPeak
        Next nRec
    End Sub

    ''' <summary>
    ''' The first index whose value lies strictly between 0 and 1e20, where a system's plot of afData
    ''' starts (051's adaptive systems); the last index if none does, -1 for an empty array.
    ''' </summary>
    Public Function GetStartIndex(ByVal afData() As Single) As Integer
        Dim nIndex As Integer
        For nIndex = 0 To afData.Length - 1
            If afData(nIndex) > 0.0F AndAlso afData(nIndex) < 1.0E+20F Then Exit For
        Next nIndex
        If nIndex > afData.Length - 1 Then nIndex = afData.Length - 1
        Return nIndex
    End Function

End Module
