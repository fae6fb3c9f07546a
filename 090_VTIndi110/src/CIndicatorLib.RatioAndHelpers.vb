Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VTIndiUtil110
Imports VelnoMex
Imports VTIndi110.CTASEnum
Imports VTIndi110.CTASStruct
Imports System.Runtime.InteropServices


Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase

#Region " INDEX"
#Region " TYPE: Function "
#Region " Name: indR2VRatio "
    'Range-to-Volatility Ratio (RVR)
    '(Highest High - Lowest Low) / Average true-range of last n-periods
    Public Overrides Function indR2VRatio(ByVal oDP As ZenveLor.CNSDPBase, _
                ByVal nPeriods As Integer, _
                ByRef afR2V() As Single) As Boolean
        Dim sModuleName As String = String.Empty

        Try
            'Initialize variables.
            Dim nRecCount As Integer = oDP.NumRec - 1
            Dim adtDates() As Date = oDP.ArrDate
            Dim afHigh() As Single = oDP.ArrHigh
            Dim afLow() As Single = oDP.ArrLow
            Dim afRange() As Single = Nothing
            Dim afAverageRange() As Single = Nothing
            Dim afHH() As Single = Nothing
            Dim afLL() As Single = Nothing

            'ReDim output and temp arrays to match data length.
            ReDim afRange(nRecCount)
            ReDim afAverageRange(nRecCount)
            ReDim afHH(nRecCount)
            ReDim afLL(nRecCount)
            ReDim afR2V(nRecCount)

            Dim i As Integer

            'Get the Highest High over n.
            If Not indHighestHigh(0, nRecCount + 1, afHigh, nPeriods, afHH) Then Return False

            'Get the Lowest Low over nPeriod.
            If Not indLowestLow(0, nRecCount + 1, afLow, nPeriods, afLL) Then Return False

            'Calculate the Range = Highest High - Lowest Low. No dependencies.
            For i = 0 To nRecCount
                ' This is each bar's own high minus low. The highest high and lowest low over n
                ' are used only in the numerator below.
                afRange(i) = afHigh(i) - afLow(i)
            Next

            'Get the n period Simple Moving Average of the True Range.
            If Not indSimpleMovAvg(0, nRecCount + 1, afRange, _
                        nPeriods, afAverageRange) Then
                Return False
            End If

            'Calculate the normalized range: Range / average true range.
            For i = 1 To nRecCount
                'Confirm there is no divide by zero.
                If Not afAverageRange(i) = 0 Then
                    ' Index 0 is never written, and bars with a zero average keep the 0 set by the
                    ' ReDim. Example: a highest high of 110, a lowest low of 100 and an average
                    ' range of 4 give 10 / 4 = 2.5.
                    afR2V(i) = (afHH(i) - afLL(i)) / afAverageRange(i)
                End If
            Next

            'Set Return Success.
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sModuleName)
            ' Only exceptions the filter accepts are logged here. Any other exception propagates
            ' to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sModuleName, False)
            Return False
        End Try

    End Function
#End Region 'indR2VRatio
#Region " Name: GetCloseArrays "
    ''' <summary>
    ''' nNumRec is both input and output. On entry it bounds how many oDP records are scanned. On a
    ''' True return it holds the count of records from nOffset onward.
    ''' </summary>
    Public Shared Function GetCloseArrays(ByVal oDP As COTDPBase, ByVal oReferenceSymbol As COTDPBase, ByRef afReferenceClose() As Single, _
    ByRef nOffset As Integer, ByRef nNumRec As Integer) As Boolean
        Dim sModuleName As String = String.Empty

        Try
            'Redimension the output arrays.
            ReDim afReferenceClose(oDP.NumRec - 1)

            Dim dtMax As Date = Nothing
            Dim dtMin As Date = Nothing

            ' Fails when either series is empty or their date spans do not meet. afReferenceClose
            ' is then already sized but all 0.
            If Not FindOverlappingDateRange(oDP.ArrDate, oDP.NumRec, oReferenceSymbol.ArrDate, oReferenceSymbol.NumRec, dtMin, dtMax) Then Return False

            'Largest and smallest overlaps.  Loop through setting values where they overlap.
            Dim nDatesArrIndex As Integer = 0
            ' The loop bound comes from the caller's nNumRec, which must not exceed oDP.NumRec. If
            ' the loop runs to the end, the counter finishes at nNumRec, so the result is the
            ' input nNumRec minus nOffset.
            Dim nTargetNumRec As Integer = nNumRec - 1
            Dim nReferenceSymbolArrIndex As Integer
            ' nOffset is the oDP record at the start of the overlap, and both nNumRec results are
            ' measured from it.
            nOffset = oDP.FindRecordByDate(dtMin)
            ' oDP dates must be ascending, because the first date past dtMax ends the scan and
            ' leaves later slots at 0.
            For nDatesArrIndex = 0 To nTargetNumRec
                'Main dataperiod within overlapping range - set close to close for reference symbol.
                If oDP.Date(nDatesArrIndex) >= dtMin And oDP.Date(nDatesArrIndex) <= dtMax Then
                    'See if there is a record for the reference symbol.
                    nReferenceSymbolArrIndex = oReferenceSymbol.FindRecordByDate(oDP.Date(nDatesArrIndex))

                    'If there is, put it's close into the array.
                    If nReferenceSymbolArrIndex >= 0 Then
                        ' Dates inside the overlap with no matching reference bar keep the 0 from
                        ' the ReDim, not FLT_FLOOR.
                        afReferenceClose(nDatesArrIndex) = oReferenceSymbol.Close(nReferenceSymbolArrIndex)
                    End If
                Else
                    'We are outside the overlap.
                    afReferenceClose(nDatesArrIndex) = FLT_FLOOR
                    If oDP.Date(nDatesArrIndex) > dtMax Then
                        'Exit logic.
                        'We are past the end of the overlap.
                        nNumRec = nDatesArrIndex - nOffset
                        Return True
                    End If

                End If
            Next nDatesArrIndex

            'If we get to this point just leave the number of records as the entire dataperiod length minus the offset.
            nNumRec = nDatesArrIndex - nOffset

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sModuleName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sModuleName, False)
            Return False
        End Try

    End Function

    '***************
    Private Shared Function FindOverlappingDateRange(ByVal arrDates1() As Date, ByVal nNumRec1 As Integer, _
    ByVal arrDates2() As Date, ByVal nNumRec2 As Integer, _
    ByRef dateMin As Date, ByRef dateMax As Date) As Boolean
        'Returns dateMin and dateMax, the min and maximum overlapping dates
        '   between two dateranges.
        Dim date1Min As Date, date1Max As Date
        Dim date2Min As Date, date2Max As Date
        ' Both series are taken as sorted ascending, so their first and last entries stand for the
        ' earliest and latest dates.
        If nNumRec1 > 0 AndAlso nNumRec2 > 0 Then
            Dim nNumRec1Index As Integer = (nNumRec1 - 1)
            Dim nNumRec2Index As Integer = (nNumRec2 - 1)
            date1Min = arrDates1(0)
            date1Max = arrDates1(nNumRec1Index)
            date2Min = arrDates2(0)
            date2Max = arrDates2(nNumRec2Index)

            ' The overlap starts at the later of the two first dates. Example: spans 1..10 and
            ' 5..20 overlap on 5..10.
            If date2Min < date1Min Then
                dateMin = date1Min
            Else
                dateMin = date2Min
            End If
            ' The overlap ends at the earlier of the two last dates.
            If date2Max > date1Max Then
                dateMax = date1Max
            Else
                dateMax = date2Max
            End If
            ' Spans that do not meet return False, though dateMin and dateMax are still assigned.
            If dateMax < dateMin Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function
#End Region 'GetCloseArrays	
#Region " Name: CustomerNumber  "

#Region " Notes / Changes "
    'TTP - 4371 customer numbers
#End Region

    Public Overrides ReadOnly Property CustomerNumber() As Integer
        Get
            Dim sModuleName As String = String.Empty

            Try
                ' The flag is set only after the read succeeds, so a failed read is retried on the
                ' next call.
                If Not mbCustNumSet Then
                    Dim sec As New CSecurity
                    mnCustNum = sec.CustomerNumber
                    mbCustNumSet = True
                End If
                Return mnCustNum
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sModuleName)
                ' Leaving the Catch without a Return yields the Integer default, 0.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sModuleName, False)
            End Try

        End Get
    End Property

#End Region 'CustomerNumber
#End Region 'TYPE: Function
#Region " TYPE: Private "

    '*************************************************************************************************
    ' This function computes the change as a percent and returns it into an array
    ' Parameters :
    ' afReferenceArray : Input arraywhose pivots are used for the percentage change calculation
    ' afOutputArray : Array filled with percent change values
    ' nStartIndex : Index in input array where data begins
    ' nEndIndex : Index in the input array where data ends
    '*************************************************************************************************
    Private Shared Function CalculatePercentageMovementByPivots(ByVal afReferenceArray() As Single, _
                ByRef afOutputArray() As Single, ByVal nStartIndex As Integer, _
                ByVal nEndIndex As Integer) As Boolean

        Dim nCurrentIndex As Integer

        ' The loop reads element nCurrentIndex - 1, so nStartIndex must be at least 1 unless the
        ' element there is FLT_FLOOR. afOutputArray must reach nEndIndex.
        For nCurrentIndex = nStartIndex To nEndIndex
            ' Branch order matters. FLT_FLOOR entries leave the output untouched, and an unchanged
            ' value copies the previous output, so a move keeps one value until the reference
            ' changes.
            If nCurrentIndex > afReferenceArray.Length - 1 Then
                'Leave what has already been calculated.
                afOutputArray(nCurrentIndex) = FLT_FLOOR
            ElseIf afReferenceArray(nCurrentIndex) = FLT_FLOOR Then
                'This is in place to leave seeded values leave alone.  There aren't
                '   any of these currently, but in case they want to use arrays
                '   that are not the closes for % change they should work.
            ElseIf afReferenceArray(nCurrentIndex) <> afReferenceArray(nCurrentIndex - 1) Then
                'A new move has started.
                'Make sure that there is no divide by zero.
                If Not afReferenceArray(nCurrentIndex) = 0 Then
                    'There is no divide by zero.
                    afOutputArray(nCurrentIndex) = _
                            (afReferenceArray(nCurrentIndex) - afReferenceArray(FindPreviousMoveIndex(afReferenceArray, nCurrentIndex))) / afReferenceArray(nCurrentIndex)
                Else
                    ' A zero reference value marks the slot as holding no value instead of
                    ' dividing.
                    afOutputArray(nCurrentIndex) = FLT_FLOOR
                End If
            Else
                'The old move should continue.
                afOutputArray(nCurrentIndex) = _
                    afOutputArray(nCurrentIndex - 1)
            End If
        Next nCurrentIndex

        Return True

    End Function

    '*************************************************************************************************
    ' This function finds the nth change in the passed change array
    ' Parameters :
    ' afChanges : Changes array
    ' nN : A change is counted every nN-th change
    '*************************************************************************************************
    Private Shared Function FindNthChange(ByVal afChanges() As Single, ByVal nN As Integer) As Integer
        Dim nFirstIndex As Integer
        Dim nCount As Integer = 0
        Dim nTempStartIndex As Integer = GetStartIndex(afChanges)
        Dim nStartIndex As Integer

        'Correct for the possibility of a invalid start index.
        If nFirstIndex > nTempStartIndex Then
            nStartIndex = nTempStartIndex
        Else
            nStartIndex = nFirstIndex
        End If

        'Correct for the possibility of receiving a 0 as a peak or valley.
        If nStartIndex = 0 Then
            nStartIndex = 1
        End If

        Dim nIndex As Integer
        ' A change is a value that differs from the previous one and is not FLT_FLOOR. Example:
        ' [5, 5, 7, 7, 3] with nN 2 returns 4. Because the scan starts at 1 or later, a result of
        ' 0 means fewer than nN changes were found.
        For nIndex = nStartIndex To afChanges.Length - 1
            'Look for a new move.
            If (afChanges(nIndex) <> afChanges(nIndex - 1)) And afChanges(nIndex) <> FLT_FLOOR Then
                'Add to the move count.
                nCount = nCount + 1
                'Compare move count to n.
                If nCount = nN Then
                    Return nIndex
                End If
            End If
        Next

        'If the nth change has not been found.
        Return 0
    End Function

    ''' <summary>
    ''' Returns the last index of the run before the one containing nIndex. Example: [2, 2, 5, 5]
    ''' with nIndex 3 returns 1. If there is no change back to the lower bound, the lower bound is
    ''' returned.
    ''' </summary>
    Private Shared Function FindPreviousMoveIndex(ByVal afMoves() As Single, ByVal nIndex As Integer) As Integer
        'Find if a different move has happened.
        Dim nIndexPosition As Integer

        For nIndexPosition = nIndex To afMoves.GetLowerBound(0) + 1 Step -1
            If afMoves(nIndexPosition) <> afMoves(nIndexPosition - 1) Then
                'Different.
                Return nIndexPosition - 1
            End If
        Next nIndexPosition

        'There is no different move.  The lowerbound is the index for the start of the move.
        Return afMoves.GetLowerBound(0)

    End Function

    ' *************************************************************************
    ' Abstract : GetStartIndex must be called by every function that uses the
    '            privious value array as anything other than an input data 
    '            array. A function could call this function to get the first 
    '            'real' value in an array. It also works when the array is 
    '            empty. 
    ' Parameters    nStart- The date index passed in by the function calling
    '                       this function.
    ' Returns       nStart- The date index of the first 'real' value.
    '               nStart=UBound(dtDate)- returned when afTest only contains
    '                                       'empty' values. 
    ' *************************************************************************
    Private Shared Function GetStartIndex(ByVal afData() As Single) As Integer
        ' Values strictly between -1E+20 and 1E+20 count as real, so FLT_FLOOR slots are skipped.
        Dim nStart As Integer
        For nStart = 0 To afData.Length - 1
            ' check to see if the value is a 'real' value
            If afData(nStart) > -1.0E+20 And _
               afData(nStart) < 1.0E+20 Then
                ' if afData(nStart) is between -1E+20 and 1E+20 
                ' it contains a 'real' value
                Exit For
            End If
        Next nStart

        ' With no real value the loop leaves nStart at Length. It is clamped to the last index,
        ' which is -1 for an empty array.
        If nStart > afData.Length - 1 Then
            nStart = afData.Length - 1
        End If

        Return nStart
    End Function

    ''' <summary>
    ''' afPeaks and afValleys are filled in place and must already hold as many slots as anValleys.
    ''' anPeaks must be at least that long.
    ''' </summary>
    Private Shared Function GetLevels(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal anPeaks() As Integer, ByVal anValleys() As Integer, _
                ByRef afPeaks() As Single, ByRef afValleys() As Single) As Boolean

        If (anPeaks Is Nothing OrElse anPeaks.Length = 0) Or (anValleys Is Nothing OrElse anValleys.Length = 0) Then Return False

        Dim nPositionCount As Integer
        Dim nPeakPosition As Integer
        Dim nValleyPosition As Integer
        For nPositionCount = 0 To UBound(anValleys)
            nPeakPosition = anPeaks(nPositionCount)
            nValleyPosition = anValleys(nPositionCount)

            ' A negative position means there is no pivot, and both levels become 0.
            If nPeakPosition < 0 Or nValleyPosition < 0 Then
                afValleys(nPositionCount) = 0
                afPeaks(nPositionCount) = 0
            Else
                'Find if the peak or the valley is most recent:
                If nPeakPosition > nValleyPosition Then

                    ' When the peak is more recent, the valley starts from the low of the peak bar
                    ' itself.
                    afPeaks(nPositionCount) = afHigh(nPeakPosition)
                    afValleys(nPositionCount) = afLow(nPeakPosition)

                    For nIndex As Integer = nPeakPosition + 1 To nPositionCount
                        afValleys(nPositionCount) = Math.Min(afValleys(nPositionCount), afLow(nIndex))
                    Next

                Else

                    afPeaks(nPositionCount) = afHigh(nValleyPosition)

                    For nIndex As Integer = nValleyPosition + 1 To nPositionCount
                        afPeaks(nPositionCount) = Math.Max(afPeaks(nPositionCount), afHigh(nIndex))
                    Next

                    afValleys(nPositionCount) = afLow(nValleyPosition)

                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns the largest of the three. On ties the earlier argument is returned, which gives the
    ''' same value.
    ''' </summary>
    Private Shared Function PureATR(ByVal fDistance1 As Single, ByVal fDistance2 As Single, ByVal fDistance3 As Single) As Single
        'Find the max.
        If fDistance1 >= fDistance2 And fDistance1 >= fDistance3 Then
            Return fDistance1
        ElseIf fDistance2 >= fDistance1 And fDistance2 >= fDistance3 Then
            Return fDistance2
        Else
            Return fDistance3
        End If
    End Function

    'Note: This function is used in cycles, Gavibci, and seasonality.
    Public Shared Function ATR(ByVal fHigh As Single, ByVal fLow As Single, ByVal fPrevClose As Single) As Single
        ' True range is the greatest of high minus low and the distances from the previous close
        ' to the high and to the low. Example: high 12, low 10 and previous close 15 give 2, 3 and
        ' 5, so 5. A filtered exception returns 0.
        Dim sModuleName As String = String.Empty

        Try
            Dim fDistance1 As Single
            Dim fDistance2 As Single
            Dim fDistace3 As Single

            fDistance1 = Math.Abs(fHigh - fLow)
            fDistance2 = Math.Abs(fPrevClose - fHigh)
            fDistace3 = Math.Abs(fPrevClose - fLow)
            Return PureATR(fDistance1, fDistance2, fDistace3)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sModuleName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sModuleName, False)
        End Try

    End Function

    ''' <summary>
    ''' anSuper(i) becomes the number of consecutive bars just before i whose value is strictly
    ''' below it (nType 1) or strictly above it (nType -1). Equal values stop the count, and anSuper
    ''' must hold at least nCount entries.
    ''' </summary>
    Private Shared Function GetSuper(ByVal afValue() As Single, _
                ByVal nType As Integer, ByRef anSuper() As Integer, ByVal nCount As Integer) As Boolean
        'See if we are too near the beginning of the array.
        If nCount < 1 Then Return False

        'Iterate through the array.
        Dim nIndex As Integer
        Dim nSuperCount As Integer
        For nIndex = 0 To nCount - 1
            nSuperCount = 1
            'iterate back until we find a lower(higher) number or get
            'to the beginning of the array
            Do While True
                ' Bars already counted for the compared bar lie below it, and so also below the
                ' current bar, so they are skipped in one step. Example: [3, 1, 2, 5] with nType 1
                ' gives 0, 0, 1, 3.
                If nIndex - nSuperCount >= 0 Then
                    'is the current number higher(lower) than the lower(higher) one?
                    If nType * afValue(nIndex) > nType * afValue(nIndex - nSuperCount) Then
                        'add the number of units the lower(higher) number is 
                        'away from its next lower highest(higher) number
                        nSuperCount += anSuper(nIndex - nSuperCount) + 1
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            ' nSuperCount started at 1 and now is the offset to the bar that stopped the count, so
            ' subtracting 1 gives the count.
            anSuper(nIndex) = nSuperCount - 1

        Next

        Return True

    End Function

    'Note: This function does not attempt to round to the nearest seasonality period.
    Private Shared Function GetSeasonalityFloatingPeriod(ByVal nPeriod As ZenveLor.enuSeasonalityFloatingPeriod) As ZenveLor.enuPeriodicity

        ' Any other value, including one outside the enum, throws ApplicationException carrying
        ' its numeric value.
        Select Case nPeriod
            Case ZenveLor.enuSeasonalityFloatingPeriod.enuWeekly
                Return ZenveLor.enuPeriodicity.enuPeriodWeekly
            Case ZenveLor.enuSeasonalityFloatingPeriod.enuMonthly
                Return ZenveLor.enuPeriodicity.enuPeriodMonthly
            Case ZenveLor.enuSeasonalityFloatingPeriod.enuQuarterly
                Return ZenveLor.enuPeriodicity.enuPeriodQuarterly
            Case ZenveLor.enuSeasonalityFloatingPeriod.enuYearly
                Return ZenveLor.enuPeriodicity.enuPeriodYearly

            Case Else
                Throw New ApplicationException("Invalid seasonality period: " & CInt(nPeriod))
        End Select

    End Function

#End Region 'TYPE: Private
#End Region 'INDEX
End Class
