Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The members of the indicator library interface that the other files of the library leave out,
''' written from their callers (the systems, the script language and this library's indicators).
''' Records without a full look-back window get FLT_FLOOR, as elsewhere in the library.
''' </summary>
Partial Public Class CIndicatorLib
    Inherits CIndicatorLibBase

    ''' <summary>
    ''' Ease of movement: the move of the bar's midpoint against the midpoint before, divided by
    ''' the box ratio (volume in 10,000s over the bar's range), averaged over lNumPeriods bars. A bar
    ''' without range or volume moves 0.
    ''' </summary>
    Public Overrides Function indEaseOfMovement(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afEOM() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If lNumRec <= 1 OrElse lNumPeriods < 1 OrElse lStartRec < 0 Then Return False
            Dim lEnd As Integer = lStartRec + lNumRec - 1
            Dim afMove(lEnd) As Single
            afMove(lStartRec) = FLT_FLOOR
            For i As Integer = lStartRec + 1 To lEnd
                Dim dRange As Double = afHigh(i) - afLow(i)
                If dRange <> 0 AndAlso afVol(i) <> 0 Then
                    afMove(i) = CSng(((afHigh(i) + afLow(i)) / 2.0 - (afHigh(i - 1) + afLow(i - 1)) / 2.0) / ((afVol(i) / 10000.0) / dRange))
                End If
            Next
            ReDim Preserve afEOM(lEnd)
            Return indSimpleMovAvgCPP(afMove, lNumPeriods, afEOM, lNumRec, lStartRec) <> 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>The highest value from lStartRec over lNumRec records; 0 without records.</summary>
    Public Overrides Function indMax(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            If lNumRec <= 0 Then Exit Function
            Dim fMax As Single = afValues(lStartRec)
            For nRec As Integer = lStartRec + 1 To lStartRec + lNumRec - 1
                If afValues(nRec) > fMax Then fMax = afValues(nRec)
            Next
            Return fMax
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function indMaxArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
        Return PairwiseExtreme(lStartRec, lNumRec, afValues1, afValues2, True)
    End Function

    Public Overrides Function indMinArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
        Return PairwiseExtreme(lStartRec, lNumRec, afValues1, afValues2, False)
    End Function

    ''' <summary>
    ''' A new array as long as afValues1 whose records in the range hold the larger (bMax) or the
    ''' smaller of the two values; a missing value (FLT_FLOOR) gives way to the other. Records
    ''' outside the range keep afValues1's value.
    ''' </summary>
    Private Function PairwiseExtreme(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal afValues1() As Single, ByVal afValues2() As Single, ByVal bMax As Boolean) As Single()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afResult() As Single = CType(afValues1.Clone(), Single())
            For nRec As Integer = lStartRec To lStartRec + lNumRec - 1
                If afValues1(nRec) = FLT_FLOOR Then
                    afResult(nRec) = afValues2(nRec)
                ElseIf afValues2(nRec) <> FLT_FLOOR Then
                    afResult(nRec) = If(bMax, Math.Max(afValues1(nRec), afValues2(nRec)), Math.Min(afValues1(nRec), afValues2(nRec)))
                End If
            Next
            Return afResult
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>The highest of the last nPeriods values (indHighestHigh); Nothing on failure.</summary>
    Public Overrides Function indMovingMaximum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal nPeriods As Integer, ByRef afValues() As Single) As Single()
        Dim afResult() As Single = Nothing
        If indHighestHigh(lStartRec, lNumRec, afValues, nPeriods, afResult) Then Return afResult
        Return Nothing
    End Function

    ''' <summary>The lowest of the last nPeriods values (indLowestLow); Nothing on failure.</summary>
    Public Overrides Function indMovingMinimum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal nPeriods As Integer, ByRef afValues() As Single) As Single()
        Dim afResult() As Single = Nothing
        If indLowestLow(lStartRec, lNumRec, afValues, nPeriods, afResult) Then Return afResult
        Return Nothing
    End Function

    Public Overrides Function indNegVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
        Return indNegVolumeIndexExp(lStartRec, lNumRec, afClose, afVol, afVI)
    End Function

    Public Overrides Function indPosVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
        Return indPosVolumeIndexExp(lStartRec, lNumRec, afClose, afVol, afVI)
    End Function

    ''' <summary>
    ''' Volatility breakout: how far the close ran from the open, in average true ranges over
    ''' lPeriodsATR bars, taken as the median of the last lPeriodsMedian bars. Beyond +0.5 or -0.5
    ''' the bar broke out of its usual range.
    ''' </summary>
    Public Overrides Function indVolatilityBreakout(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodsATR As Integer, ByVal lPeriodsMedian As Integer, ByRef afVolatilityBreak() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If lNumRec <= 1 OrElse lPeriodsATR < 1 OrElse lPeriodsMedian < 1 OrElse lStartRec < 0 Then Return False
            Dim lEnd As Integer = lStartRec + lNumRec - 1
            Dim afRange(lEnd) As Single, afATR(lEnd) As Single, afRun(lEnd) As Single
            afRange(lStartRec) = FLT_FLOOR
            For i As Integer = lStartRec + 1 To lEnd
                afRange(i) = Math.Max(afHigh(i), afClose(i - 1)) - Math.Min(afLow(i), afClose(i - 1))
            Next
            indSimpleMovAvgCPP(afRange, lPeriodsATR, afATR, lNumRec, lStartRec)
            For i As Integer = lStartRec To lEnd
                afRun(i) = If(afATR(i) = FLT_FLOOR OrElse afATR(i) = 0, FLT_FLOOR, (afClose(i) - afOpen(i)) / afATR(i))
            Next
            ReDim Preserve afVolatilityBreak(lEnd)
            Dim afWindow(lPeriodsMedian - 1) As Single
            For i As Integer = lStartRec To lEnd
                afVolatilityBreak(i) = FLT_FLOOR
                If i - lPeriodsMedian + 1 < lStartRec OrElse afRun(i - lPeriodsMedian + 1) = FLT_FLOOR Then Continue For
                Array.Copy(afRun, i - lPeriodsMedian + 1, afWindow, 0, lPeriodsMedian)
                Array.Sort(afWindow)
                afVolatilityBreak(i) = If(lPeriodsMedian Mod 2 = 1, afWindow(lPeriodsMedian \ 2), (afWindow(lPeriodsMedian \ 2 - 1) + afWindow(lPeriodsMedian \ 2)) / 2.0F)
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Volume price trend over lNumPeriods bars: the sum of each bar's volume times the close's
    ''' fractional change from the bar before.
    ''' </summary>
    Public Overrides Function indVolumePriceTrend(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afVPT() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If lNumRec <= 1 OrElse lNumPeriods < 1 OrElse lStartRec < 0 Then Return False
            Dim lEnd As Integer = lStartRec + lNumRec - 1
            Dim afBar(lEnd) As Single
            afBar(lStartRec) = FLT_FLOOR
            For i As Integer = lStartRec + 1 To lEnd
                If afClose(i - 1) <> 0 Then afBar(i) = afVol(i) * (afClose(i) - afClose(i - 1)) / afClose(i - 1)
            Next
            ReDim Preserve afVPT(lEnd)
            If indSimpleMovAvgCPP(afBar, lNumPeriods, afVPT, lNumRec, lStartRec) = 0 Then Return False
            For i As Integer = lStartRec + lNumPeriods To lEnd
                afVPT(i) *= lNumPeriods
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>Weighted close: (high + low + 2 * close) / 4.</summary>
    Public Overrides Function indWeightedClose(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afWeightedClose() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If nNumRec <= 0 OrElse nStartRec < 0 Then Return False
            ReDim Preserve afWeightedClose(nStartRec + nNumRec - 1)
            For i As Integer = nStartRec To nStartRec + nNumRec - 1
                afWeightedClose(i) = (afHigh(i) + afLow(i) + 2 * afClose(i)) / 4
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Pivots by bar count: a peak is a high above the nPeriods highs before it and not below the
    ''' nPeriods highs after it, known nPeriods bars later; valleys the other way round. anPeaks and
    ''' anValleys get, for each bar, the record of the latest pivot known at that bar, -1 before the
    ''' first (093's trend lines read them so).
    ''' </summary>
    Public Overrides Function indZigZag(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afHigh As Single(), ByVal afLow As Single(), ByVal nPeriods As Integer, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If nNumRec <= 0 OrElse nPeriods < 1 OrElse nStartRec < 0 Then Return False
            Dim lEnd As Integer = nStartRec + nNumRec - 1
            Dim nPeak As Integer = -1, nValley As Integer = -1
            ReDim Preserve anPeaks(lEnd)
            ReDim Preserve anValleys(lEnd)
            For i As Integer = nStartRec To lEnd
                Dim j As Integer = i - nPeriods
                If j - nPeriods >= nStartRec Then
                    Dim bPeak As Boolean = True, bValley As Boolean = True
                    For k As Integer = j - nPeriods To i
                        If k < j Then
                            bPeak = bPeak AndAlso afHigh(k) < afHigh(j)
                            bValley = bValley AndAlso afLow(k) > afLow(j)
                        ElseIf k > j Then
                            bPeak = bPeak AndAlso afHigh(k) <= afHigh(j)
                            bValley = bValley AndAlso afLow(k) >= afLow(j)
                        End If
                    Next
                    If bPeak Then nPeak = j
                    If bValley Then nValley = j
                End If
                anPeaks(i) = nPeak
                anValleys(i) = nValley
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function indZigZagOld(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal fPercentAdjusted As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If lNumRec <= 0 OrElse lStartRec < 0 Then Return False
            ReDim Preserve anPeaks(lStartRec + lNumRec - 1)
            ReDim Preserve anValleys(lStartRec + lNumRec - 1)
            Return indZigZagOldCPP(afHigh, afLow, fPercentAdjusted, anPeaks, anValleys, lNumRec, lStartRec) <> 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
