Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex.modUtilityMain

Partial Public Class CIndicatorLib
    Inherits CIndicatorLibBase

#Region "Generic Helper Functions"
    ''' <summary>
    ''' Spreads each bar's volume evenly over the price bins between its low and high, and tracks
    ''' the bin with the most volume. afPriceScale must be evenly spaced, since only its first two
    ''' entries set the bin width. afTPOVolume is reallocated with one entry per bin, dropping what
    ''' the caller passed.
    ''' </summary>
    Private Function CalculateVolumeProfile(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afPriceScale() As Single, ByRef fMaxVolumePrice As Single, ByRef afTPOVolume() As Single, ByRef nMVPIndex As Integer, ByRef fMaxVolume As Single) As Boolean
        'Returns
        '   False if no PriceScale
        '   True, sets return parameters

        'Locals
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afClose() As Single
        Dim afVol() As Single

        Dim fPrice0 As Single
        Dim fDelta As Single

        Dim nLowPriceIndex As Integer
        Dim nHighPriceIndex As Integer
        Dim nPriceIndex As Integer
        Dim nRec As Integer
        Dim nHighestPriceScaleIndex As Integer

        If (afPriceScale Is Nothing) Then
            Return False
        End If

        nHighestPriceScaleIndex = afPriceScale.Length - 1

        ReDim afTPOVolume(nHighestPriceScaleIndex)

        afVol = oDP.ArrVolume

        'Special handling for 1 Price Bin
        If (nHighestPriceScaleIndex = 0) Then
            fMaxVolumePrice = afPriceScale(0)
            For nRec = nStartRec To nEndRec
                afTPOVolume(0) += afVol(nRec)
            Next nRec
            fMaxVolume = afTPOVolume(0)
            nMVPIndex = 0
            Return True
        End If

        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afClose = oDP.ArrClose
        fPrice0 = afPriceScale(0)
        fDelta = afPriceScale(1) - afPriceScale(0)

        fMaxVolume = 0.0#
        For nRec = nStartRec To nEndRec
            'Convert High/Low Price for this bar to bin price IDs
            nLowPriceIndex = DiscretizePriceValue(afLow(nRec) - fPrice0, fDelta) / fDelta
            nHighPriceIndex = DiscretizePriceValue(afHigh(nRec) - fPrice0, fDelta) / fDelta

            'Apply Volume Weighted to all price bins this bar traded at
            For nPriceIndex = Max(0, nLowPriceIndex) To Min(nHighPriceIndex, nHighestPriceScaleIndex)
                afTPOVolume(nPriceIndex) += (afVol(nRec) / (nHighPriceIndex - nLowPriceIndex + 1))
                ' The comparison is strict, so among bins with equal final volume, the one that
                ' reached it first keeps the POC.
                If (afTPOVolume(nPriceIndex) > fMaxVolume) Then
                    fMaxVolume = afTPOVolume(nPriceIndex)
                    fMaxVolumePrice = afPriceScale(nPriceIndex)
                    nMVPIndex = nPriceIndex
                End If
            Next nPriceIndex

        Next nRec

        Return True

    End Function

    ''' <summary>
    ''' Starts from the POC bin and grows two bins at a time toward the side whose next two bins
    ''' hold more TPO count. It stops at 70 percent of nTPOSum or more. Example: nTPOSum 200 needs
    ''' at least 140. Both arrays must be the same length, and nPOCIndex must be a valid index into
    ''' them.
    ''' </summary>
    Private Sub CalculateValueArea(ByVal afPriceScale() As Single, ByVal afTPOCount() As Single, ByVal nPOCIndex As Integer, ByVal nTPOSum As Integer, ByRef fValueAreaLow As Single, ByRef fValueAreaHigh As Single, ByRef nValueAreaLowIndex As Integer, ByRef nValueAreaHighIndex As Integer)
        'PURPOSE: Given the TPO Count information for a given price profile, expand the default Profile (with
        '         center point on the passed in POC Index, to the 70% Value Area Guidelines
        'PARAMETERS: afPriceScale - array of bin price values (low to high order)
        '            afTPOCount - corresponding array of TPO Counts per afPriceScale proce bin
        '            nPOCIndex - The Index into afPriceScale and afTPOCount for the Point of Control
        '            nTPOSum - Total of afTPOCount
        '            Various return paramters
        'OVERVIEW: 1) Center Value around the POC
        '          2) Expand while Compare Sum of Prices above Value Area to Prices below Value Area
        '             until we encompass 70% of TPO Count

        Dim nValueAreaTPOSum As Integer
        Dim nHighSum As Integer
        Dim nLowSum As Integer

        ' Single counts are rounded to whole numbers, halves to even, here and in each pair sum
        ' below, so fractional volume loses its fraction.
        nValueAreaTPOSum = afTPOCount(nPOCIndex)
        nValueAreaHighIndex = nPOCIndex
        nValueAreaLowIndex = nPOCIndex

        'Expand this default Value Area until we cover 70% of Volume
        Do While (nValueAreaTPOSum < (nTPOSum * 0.7))
            'Compare the TPO Count between one bin above and below the value area
            'Add the one with the most TPO Count
            nHighSum = 0
            If (nValueAreaHighIndex + 1 <= UBound(afTPOCount)) Then nHighSum = afTPOCount(nValueAreaHighIndex + 1)
            If (nValueAreaHighIndex + 2 <= UBound(afTPOCount)) Then nHighSum = nHighSum + CInt(afTPOCount(nValueAreaHighIndex + 2))

            nLowSum = 0
            If (nValueAreaLowIndex >= 1) Then nLowSum = afTPOCount(nValueAreaLowIndex - 1)
            If (nValueAreaLowIndex >= 2) Then nLowSum = nLowSum + CInt(afTPOCount(nValueAreaLowIndex - 2))

            ' Ties go to the upper side. The upper side is taken only while at least one bin
            ' remains above.
            If nHighSum >= nLowSum And (nValueAreaHighIndex + 1 <= UBound(afTPOCount)) Then
                nValueAreaTPOSum = nValueAreaTPOSum + nHighSum
                'Move nValueAreaHighIndex past already accounted for TPOs. i.e. skip any 0 TPO Count Bins
                nValueAreaHighIndex += 1
                If (nValueAreaHighIndex + 1) <= UBound(afTPOCount) Then nValueAreaHighIndex += 1
            ElseIf (nValueAreaLowIndex >= 1) Then
                nValueAreaTPOSum = nValueAreaTPOSum + nLowSum
                'Move nValueAreaLowIndex past already accounted for TPOs. i.e. skip any 0 TPO Count Bins
                nValueAreaLowIndex -= 1
                If (nValueAreaLowIndex >= 1) Then nValueAreaLowIndex -= 1
            Else
                Exit Do
            End If

            ' Stops once both edges of the scale are reached, even if 70 percent was not covered.
            If (nValueAreaHighIndex >= UBound(afTPOCount) And nValueAreaLowIndex <= 0) Then Exit Do

        Loop

        'VALIDATION: Back off nValueAreaHighIndex/nValueAreaLowIndex if at Index, and Last TPOCount was set to a 0 Count
        If nValueAreaLowIndex >= 0 And nValueAreaLowIndex < UBound(afTPOCount) Then
            If afTPOCount(nValueAreaLowIndex) = 0 Then nValueAreaLowIndex += 1
        End If

        If nValueAreaHighIndex > 0 And nValueAreaHighIndex <= UBound(afTPOCount) Then
            If afTPOCount(nValueAreaHighIndex) = 0 Then nValueAreaHighIndex -= 1
        End If

        fValueAreaLow = afPriceScale(nValueAreaLowIndex)
        fValueAreaHigh = afPriceScale(nValueAreaHighIndex)

    End Sub

    ''' <summary>
    ''' Returns the midpoint of the raw low and high, taken before they are snapped to fCellHeight,
    ''' so the center need not fall on a cell. An empty range (nStartRec &gt; nEndRec) leaves fMin
    ''' at +Infinity and fMax at -Infinity, and returns NaN.
    ''' </summary>
    Private Function CalculateProfileCenter(ByVal afLow() As Single, ByVal afHigh() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fCellHeight As Single, ByRef fMin As Single, ByRef fMax As Single) As Single
        'PURPOSE: Compute min/max/center price for a given a data range

        'Locals
        Dim nRec As Integer

        fMax = Single.NegativeInfinity
        fMin = Single.PositiveInfinity
        For nRec = nStartRec To nEndRec
            fMax = Max(fMax, afHigh(nRec))
            fMin = Min(fMin, afLow(nRec))
        Next nRec

        CalculateProfileCenter = (fMin + fMax) / 2.0#
        'Cell Discretion
        fMin = DiscretizePriceValue(fMin, fCellHeight)
        fMax = DiscretizePriceValue(fMax, fCellHeight)

    End Function

    ''' <summary>Round Price Value to nearest Cell Height increment</summary>
    ''' <returns>Single - Rounded fValue</returns>
    Private Function DiscretizePriceValue(ByVal fValue As Single, ByVal fCellHeight As Single) As Single

        ' A zero or negative cell height returns the value unrounded.
        If (fCellHeight <= 0) Then Return fValue

        ' Math.Round rounds halves to even, so 2.5 cells becomes 2 and 3.5 becomes 4.
        Return Round((fValue / fCellHeight), 0) * fCellHeight

    End Function
#End Region

#Region "Generic Indicator Functions"

    '==============================================================================
    Public Overrides Function indCAR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByRef afCAR() As Single) As Boolean

        'PURPOSE: Compound Average Return calculation
        'PARAMETERS: lStartRec - Subscript of data to begin calculating
        '            lNumRec - Number of records to calculate
        '            afData - Array of security data - Close prices
        '            afCAR - Used to return Compound Return Indicator values
        'RETURNS: TRUE - Successful
        'CREATED: 11/26/07

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            'Locals
            Dim fReturn As Single
            Dim dYears As Double
            Dim i As Integer

            'Initialize variables
            indCAR = False

            'check for valid count parameter
            If (lNumRec <= 0) Then Exit Function

            'disallow attempts to read past end of array
            If (lStartRec + lNumRec > UBound(afData) + 1) Then Exit Function

            'Allocate ReturnString for return data
            ReDim Preserve afCAR(lStartRec + lNumRec - 1)

            ' Starts one past lStartRec because dYears would be 0 there. afCAR(lStartRec) keeps
            ' its earlier value.
            For i = lStartRec + 1 To lStartRec + lNumRec - 1

                'Calculate % return ((current_value - 1st value) / 1st value)
                fReturn = (afData(i) - afData(lStartRec)) / afData(lStartRec)
                ' Uses 252 trading days per year. Example: 126 bars after the start is 0.5 years,
                ' and a 10 percent gain then gives 1.1^2 - 1 = 0.21.
                dYears = (i - lStartRec) / 252

                'Transform holding period return (HPR) to Compound Average Return (CAR):
                afCAR(i) = CType((1 + fReturn) ^ (1 / dYears) - 1, Single)

            Next i

            indCAR = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ' The exception is logged and the function returns its default, False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '==============================================================================

    '==============================================================================
    Public Overrides Function indMaxDrawDown(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByRef afMaxDrawDown() As Single) As Boolean

        'PURPOSE: Determine the Maximum Drawdown for each period in the data array
        'PARAMETERS: lStartRec - Subscript of data to begin calculating
        '            lNumRec - Number of records to calculate
        '            afData - Array of security data - Close prices
        '            afMaxDrawDown - Used to return Max Drawdown Indicator values
        'RETURNS: TRUE - Successful
        'CREATED: 12/5/07
        'NOTES: MaxDrawDown values are returned as positive values

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            'Locals
            Dim dDrawDown As Double
            Dim fPeakValue As Double
            Dim fMaxDD As Single
            Dim i As Integer

            'Initialize variables
            indMaxDrawDown = False

            'check for valid count parameter
            If (lNumRec <= 0) Then Exit Function

            'disallow attempts to read past end of array
            If (lStartRec + lNumRec > UBound(afData) + 1) Then Exit Function

            'Allocate ReturnString for return data
            ReDim Preserve afMaxDrawDown(lStartRec + lNumRec - 1)

            ' The peak starts at 0, so the first positive price becomes the peak.
            fPeakValue = 0.0#
            fMaxDD = 0.0#

            For i = lStartRec To lStartRec + lNumRec - 1

                ' A zero or negative price ends with False, leaving the entries already written in
                ' place.
                If (afData(i) <= 0) Then
                    Return False
                ElseIf (afData(i) > fPeakValue) Then
                    fPeakValue = afData(i)
                Else
                    'Calculate Drawdown (%)
                    dDrawDown = (fPeakValue - afData(i)) / fPeakValue
                    'Save as MaxDD, if larger than existing MaxDD
                    If (dDrawDown > fMaxDD) Then fMaxDD = dDrawDown
                End If

                'Return maximum drawdown identified up until current point
                afMaxDrawDown(i) = fMaxDD
            Next i

            indMaxDrawDown = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '==============================================================================

    '==============================================================================
    Public Overrides Function indCalmar(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByRef afCalmar() As Single) As Boolean

        'PURPOSE: Determine the Calmar Ratio for each period in the data array
        'PARAMETERS: lStartRec - Subscript of data to begin calculating
        '            lNumRec - Number of records to calculate
        '            afData - Array of security data - Close prices
        '            afCalmar - Used to return Calmar Ratio Indicator values
        'RETURNS: TRUE - Successful
        'CREATED: 12/5/07

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            'Locals
            Dim fReturn As Single
            Dim fCAR As Single
            Dim dDrawDown As Double
            Dim dYears As Double
            Dim fMaxDD As Single
            Dim fPeakValue As Double
            Dim i As Integer

            'Initialize variables
            indCalmar = False

            'check for valid count parameter
            If (lNumRec <= 0) Then Exit Function

            'disallow attempts to read past end of array
            If (lStartRec + lNumRec > UBound(afData) + 1) Then Exit Function

            'Allocate ReturnString for return data
            ReDim Preserve afCalmar(lStartRec + lNumRec - 1)

            fPeakValue = 0.0#
            fMaxDD = 0.0#

            For i = lStartRec To lStartRec + lNumRec - 1

                If (afData(i) <= 0) Then
                    Return False
                Else
                    'Calculate % return ((current_value - 1st value) / 1st value)
                    fReturn = (afData(i) - afData(lStartRec)) / afData(lStartRec)
                    dYears = (i - lStartRec) / 252

                    'Transform holding period return (HPR) to Compound Average Return (CAR):
                    fCAR = CType((1 + fReturn) ^ (1 / dYears) - 1, Single)

                    'Check for new Peak value
                    If (afData(i) > fPeakValue) Then
                        fPeakValue = afData(i)
                    Else
                        'Calculate Drawdown (%)
                        dDrawDown = (fPeakValue - afData(i)) / fPeakValue
                        'Save as MaxDD, if larger than existing MaxDD
                        If (dDrawDown > fMaxDD) Then fMaxDD = dDrawDown
                    End If

                    'Calculate Calmar if MaxDD <> 0
                    If (fMaxDD <> 0) Then afCalmar(i) = fCAR / fMaxDD

                End If
            Next i

            indCalmar = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '==============================================================================

    '==============================================================================
    Public Overrides Function indTSA(ByVal oDP As CNSDPBase, ByVal afData() As Single, ByVal nPeriodicity As Integer, ByVal nSegments As Integer, ByVal nMethod As Integer, ByVal bAutomaticScaling As Boolean, ByVal nAutomaticBars As Integer, ByVal fMinimumScale As Single, ByVal fMaximumScale As Single, ByVal nSegmentsBack As Integer, ByRef afTSI() As Single) As Boolean

        'PURPOSE:       This procedure will compute a Trend Strength indicator
        'PARAMETERS:    oDP - Open Security
        'RETURNS:       True - If successful False otherwise
        'CREATED:       8/26/2010
        'NOTES:         Enhanced TSI with selectable input data, calculation method, scaling bounds

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty

        'Locals
        Dim lBarIdx As Integer
        Dim oDPTime As CNSDPBase
        Dim nPeakBarIdx As Integer
        Dim lSegmentStart As Integer
        Dim lSegmentEnd As Integer
        Dim lNumDays As Integer
        Dim lSegment As Integer
        Dim fSegmentReferenceValue As Single
        Dim bScaleData As Boolean
        Dim lNumData As Integer
        Dim fSegmentsRangeMin() As Single
        Dim fSegmentsRangeMax() As Single
        Dim fSegmentMin As Single
        Dim fSegmentMax As Single
        Dim afBarCloses() As Single
        Dim afTabSort() As Single

        Try
            'initialize variables

            If (goSecurity.AuthorizedProfitView() = False) Then
                indTSA = False
                Exit Function
            End If

            ' Scaling to 0..100 is on only when both fMinimumScale and fMaximumScale are nonzero,
            ' even with bAutomaticScaling set. The automatic bounds are applied only in that case.
            ' A bound of exactly 0 turns scaling off.
            bScaleData = ((fMinimumScale <> 0) And (fMaximumScale <> 0))

            'only four calculation methods defined (Most Recent, Simple, Weighted, Median)
            If (nMethod > 3) Then
                indTSA = False
                Exit Function
            End If

            If (nSegments <= 0) Then
                indTSA = False
                Exit Function
            End If

            If (nSegmentsBack < 0) Then
                indTSA = False
                Exit Function
            End If

            If (nPeriodicity < 0) Then
                indTSA = False
                Exit Function
            End If

            ' nPeriodicity 0 returns oDP itself, so segments are then counted in bars of the same
            ' series.
            oDPTime = GetDTSymbolAndTimeframe(oDP, , nPeriodicity)
            If (oDPTime Is Nothing) Then
                indTSA = False
                Exit Function
            End If

            ' nAutomaticBars must be positive even when automatic scaling is off. It is the
            ' look-back length for the lowest-low and highest-high bounds.
            lNumDays = nAutomaticBars
            If lNumDays <= 0 Then
                indTSA = False
                Exit Function
            End If

            If (bAutomaticScaling) Then
                ' Method 1 yields a change per bar, so its automatic bounds come from bar-to-bar
                ' differences rather than raw values. Entry 0 of the differences stays 0.
                If (nMethod = 1) Then
                    ReDim afBarCloses(UBound(afData))
                    For lBarIdx = 1 To UBound(afBarCloses)
                        afBarCloses(lBarIdx) = afData(lBarIdx) - afData(lBarIdx - 1)
                    Next lBarIdx
                Else
                    afBarCloses = afData
                End If

                If (Not indLowestLow(0, UBound(afBarCloses) + 1, afBarCloses, lNumDays, fSegmentsRangeMin)) Then
                    indTSA = False
                    Exit Function
                End If
                If (Not indHighestHigh(0, UBound(afBarCloses) + 1, afBarCloses, lNumDays, fSegmentsRangeMax)) Then
                    indTSA = False
                    Exit Function
                End If
            Else
                'only one scale factor
                fSegmentMin = fMinimumScale
                fSegmentMax = fMaximumScale
            End If

            'disallow attempts to read past end of array
            lNumData = afData.Length

            If (lNumData < 0) Then
                indTSA = False
                Exit Function
            End If

            ReDim afTSI(UBound(afData))

            For lBarIdx = 0 To lNumData - 1

                If bAutomaticScaling Then
                    ' Bars past the end of the range arrays keep the bounds of the last bar that
                    ' had them.
                    If (lBarIdx < UBound(fSegmentsRangeMin) + 1) Then
                        fSegmentMin = fSegmentsRangeMin(lBarIdx)
                    End If

                    If (lBarIdx < UBound(fSegmentsRangeMax) + 1) Then
                        fSegmentMax = fSegmentsRangeMax(lBarIdx)
                    End If
                Else
                    'only one scale factor
                    fSegmentMin = fMinimumScale
                    fSegmentMax = fMaximumScale
                End If

                fSegmentReferenceValue = 0.0

                'find the value of the peak close in the segment
                nPeakBarIdx = -1
                lSegmentEnd = lBarIdx

                'have to set up the range based on whether passing in current index or next index, otherwise overlapping ranges
                lSegmentStart = oDPTime.FindRecordByDate(oDP.Date(lSegmentEnd)) - nSegmentsBack - (nSegments - 1)
                If (lSegmentStart >= 0) Then
                    lSegmentStart = oDP.FindRecordByDate(oDPTime.Date(lSegmentStart))
                End If

                ' With nPeriodicity 0, oDPTime is oDP itself, and the end stays on the current bar
                ' even when nSegmentsBack is above 0. Otherwise the end moves to one bar before
                ' the bar found for the oDPTime record nSegmentsBack-1 steps back. With
                ' nSegmentsBack 1, this leaves out the current higher-timeframe record.
                If (nSegmentsBack > 0 And Not nPeriodicity = 0) Then
                    lSegmentEnd = oDPTime.FindRecordByDate(oDP.Date(lSegmentEnd)) - (nSegmentsBack - 1)
                    If (lSegmentEnd > 0) Then
                        lSegmentEnd = oDP.FindRecordByDate(oDPTime.Date(lSegmentEnd)) - 1
                    End If

                End If

                Select Case nMethod
                    Case 0  'most recent
                        nPeakBarIdx = lSegmentEnd
                        If (nPeakBarIdx >= 0 And nPeakBarIdx < UBound(afData) + 1) Then
                            fSegmentReferenceValue = afData(nPeakBarIdx)
                        End If
                    Case 3  'median
                        If (lSegmentEnd >= 0 And lSegmentStart >= 0 And lSegmentEnd >= lSegmentStart) Then
                            ReDim afTabSort(lSegmentEnd - lSegmentStart)
                            For lSegment = lSegmentStart To lSegmentEnd
                                afTabSort(lSegment - lSegmentStart) = afData(lSegment)
                            Next lSegment
                            System.Array.Sort(Of Single)(afTabSort)
                            ' An even count takes the mean of the two middle values, so 1,3,5,7
                            ' gives 4.
                            fSegmentReferenceValue = afTabSort(afTabSort.Length \ 2)
                            If (afTabSort.Length Mod 2 = 0) Then
                                fSegmentReferenceValue = (fSegmentReferenceValue + afTabSort(afTabSort.Length \ 2 - 1)) / 2
                            End If
                        End If
                    Case 1  'simple average
                        If (lSegmentEnd >= 0 And lSegmentStart >= 0 And lSegmentEnd >= lSegmentStart) Then
                            ' This is the change from the first to the last value of the segment
                            ' divided by its bar count. Example: 10 at the start and 16 at the end
                            ' over 4 bars gives 1.5.
                            fSegmentReferenceValue = (afData(lSegmentEnd) - afData(lSegmentStart)) / (lSegmentEnd - lSegmentStart + 1)
                        End If
                    Case 2  'weighted average
                        If (lSegmentEnd >= 0 And lSegmentStart >= 0 And lSegmentEnd >= lSegmentStart) Then
                            For lSegment = lSegmentStart To lSegmentEnd
                                ' Each value gets the weight 1/count, so the sum ends as the plain
                                ' mean of the segment.
                                fSegmentReferenceValue = fSegmentReferenceValue + afData(lSegment) / (lSegmentEnd - lSegmentStart + 1)
                            Next lSegment
                        End If
                End Select

                'check if scale values are equal (divide by zero)
                If Not ((fSegmentMax = fSegmentMin) And (bScaleData)) Then

                    'check if scale to percent
                    If (bScaleData) Then
                        ' CInt rounds to a whole percent, halves to even. Example: min 10, max 30
                        ' and reference 25 give 75. The result is then clamped to 0..100.
                        fSegmentReferenceValue = CInt((fSegmentReferenceValue - fSegmentMin) / (fSegmentMax - fSegmentMin) * 100.0!)

                        'set bounds on return value
                        fSegmentReferenceValue = Max(fSegmentReferenceValue, 0.0!)
                        fSegmentReferenceValue = Min(fSegmentReferenceValue, 100.0!)
                    End If

                    afTSI(lBarIdx) = fSegmentReferenceValue

                End If

            Next lBarIdx

            indTSA = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '==============================================================================

#End Region

#Region "Generic Indicator Class Helper Functions"

    Private Function GetDTSymbolAndTimeframe(ByVal oDP As CNSDPBase, Optional ByVal sSymbol As String = "", Optional ByVal nTimeframe As Integer = 0) As CNSDPBase

        'PURPOSE: Impliments a method for getting various timeframes from same security for comparing zigzags across timeframes of same instrument
        'PARAMETERS: oDp - Open Security
        '            sSymbol - Optional to specify symbol other than that of oDP
        '            nTimeframe - specifies timeframe
        'RETURNS: CNSDPBase - Security class initialized with timeframe
        'CREATED: 7/20/07
        'NOTES:           nTimeframe:   0-current 1..3-next higher timeframes, 4-5minute, 5-15minute, 6-30minute, 7-60minute, 8-fourhourly, 9-hourly

        Dim i As Integer
        Dim par As Short
        Dim per As enuPeriodicity
        Dim nTimeframeIdx As Integer = -1
        Dim nCurrentTimeframeIdx As Integer
        Dim SingletonPeriod As VelnoMex.CPeriod

        ' With no symbol and timeframe 0, the same object comes back rather than a new series.
        If (sSymbol = "" And nTimeframe = 0) Then
            GetDTSymbolAndTimeframe = oDP
            Exit Function
        End If

        ' IIf evaluates both arguments, so oDP.Symbol is read even when sSymbol is given.
        sSymbol = IIf(sSymbol.Length > 0, sSymbol, oDP.Symbol)


        per = oDP.Periodicity
        par = oDP.Compression

        If (nTimeframe <> 0) Then

            'do not consider tic and Minute data unless explicity selected
            If (nTimeframe <= 3) Then

                ' Get index for current timeframe for starting point.
                For i = 0 To goVote.NumPeriods - 1
                    If (oDP.Periodicity = goVote.Period(i).Periodicity) And (oDP.Compression = goVote.Period(i).Compression) Then
                        nTimeframeIdx = i
                        Exit For
                    End If
                Next i


                If nTimeframeIdx < 0 Then
                    Return Nothing
                End If

                nCurrentTimeframeIdx = nTimeframeIdx + nTimeframe
                If (nCurrentTimeframeIdx < 0 Or nCurrentTimeframeIdx >= goVote.NumPeriods) Then
                    Return Nothing
                End If
                SingletonPeriod = goVote.Period(nCurrentTimeframeIdx)
            Else
                ' Codes above 9 match nothing here, so oDP's own periodicity and compression are
                ' kept.
                Select Case nTimeframe
                    Case 4 '5-minutes
                        SingletonPeriod = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 5)
                    Case 5 '15-minutes
                        SingletonPeriod = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 15)
                    Case 6 '30-minutes
                        SingletonPeriod = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 30)
                    Case 7 '60-minutes
                        SingletonPeriod = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 60)
                    Case 8 ' Fourhours
                        SingletonPeriod = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 240)
                    Case 9 ' Hourly
                        SingletonPeriod = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 60)
                End Select

            End If
            If (Not SingletonPeriod Is Nothing) Then
                per = SingletonPeriod.Periodicity
                par = SingletonPeriod.Compression
            End If
        End If

        GetDTSymbolAndTimeframe = oDP.GetDPEx(sSymbol, "", "", enuSymbolType.enuSymbolTypeInvalid, per, par)

    End Function
#End Region

    '================================================================================
    Public Overrides Function indInitializeWTPivots(ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean, ByVal PivotCount As Integer, ByVal nStart As Integer) As Boolean
        'PURPOSE: Initializes the Pivot arrays and the initial pivot type for the WTPivots function

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Locals
            Dim i As Integer

            ' Slots 0 to PivotCount-1 of all four arrays are seeded with nStart and its close.
            ' indWTPivots reports False until real pivots have pushed these seeds out.
            For i = 0 To PivotCount - 1
                afHighPivot(i) = afClose(nStart)
                afLowPivot(i) = afClose(nStart)
                anLowBar(i) = nStart
                anHighBar(i) = nStart
            Next i

            'Determine initial pivot type(High or Low)- Pivot Type: 1 = High      -1 = Low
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

            ' No Initial Signals.
            bSignalOK = False

            indInitializeWTPivots = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '================================================================================

    '=============================================================================
    Public Overrides Function indWTPivots(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByRef afMeasure() As Single, ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, fPivotSense As Single, ByRef bSignalOK As Boolean, ByRef afATR() As Single) As Boolean

        'PURPOSE: Computes Pivot Points for WillTrend

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty
        Dim bPivotsSet As Boolean

        Try
            ' Locals
            Dim i As Integer
            Dim nNumPivots As Integer

            ' Get length of Pivot Arrays. All Pivot Arrays should be the same length.
            nNumPivots = UBound(afLowPivot) + 1

            ' While tracking a high, a higher fHigh moves the candidate. A reversal needs
            ' afMeasure to fall more than fPivotSense times this bar's ATR below its value at the
            ' candidate bar. Example: measure 50 at the candidate, sense 2 and ATR 1.5 need a
            ' value below 47.
            If nPivotType > 0 Then
                If fHigh > fNewPivot Then
                    fNewPivot = fHigh
                    nNewPivotBar = nRec
                ElseIf afMeasure(nRec) < afMeasure(nNewPivotBar) - fPivotSense * afATR(nRec) Then
                    ' Shifts the history so that slot 0 always holds the newest confirmed pivot.
                    ' The oldest pivot drops off.
                    For i = nNumPivots - 1 To 1 Step -1
                        afHighPivot(i) = afHighPivot(i - 1)
                        anHighBar(i) = anHighBar(i - 1)
                    Next i
                    afHighPivot(0) = fNewPivot
                    anHighBar(0) = nNewPivotBar
                    nPivotType = -1
                    fNewPivot = fLow
                    nNewPivotBar = nRec
                    bSignalOK = True
                End If
            ElseIf nPivotType < 0 Then
                If fLow < fNewPivot Then
                    fNewPivot = fLow
                    nNewPivotBar = nRec
                ElseIf afMeasure(nRec) > afMeasure(nNewPivotBar) + fPivotSense * afATR(nRec) Then
                    For i = nNumPivots - 1 To 1 Step -1
                        afLowPivot(i) = afLowPivot(i - 1)
                        anLowBar(i) = anLowBar(i - 1)
                    Next i
                    afLowPivot(0) = fNewPivot
                    anLowBar(0) = nNewPivotBar
                    nPivotType = 1
                    fNewPivot = fHigh
                    nNewPivotBar = nRec
                    bSignalOK = True
                End If
            End If

            'Return True once LowPivot and HighPivot have been set for the first time.
            If (Not (anLowBar(nNumPivots - 1) = anLowBar(nNumPivots - 2))) And Not (anHighBar(nNumPivots - 1) = anHighBar(nNumPivots - 2)) Then
                bPivotsSet = True
            End If

            indWTPivots = bPivotsSet

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '=============================================================================

    '=============================================================================
    Public Overrides Function indCalculateMoneyFlow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByRef afVolume() As Single, ByVal nPeriods As Integer, ByRef afValues() As Single) As Boolean

        'Errors handled internally
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim afRawFlow(lNumRec - 1) As Double
            Dim afClose() As Single
            Dim afVol() As Single
            Dim dMultiplier As Double
            Dim nRec As Integer
            Dim dMoneyFlow As Double

            ' An nPeriods of 0 makes this Infinity rather than an error, and the check below then
            ' returns False.
            dMultiplier = 1 / nPeriods

            'Initialize return
            dMoneyFlow = 0.0#

            indCalculateMoneyFlow = False

            ' Needs more records than nPeriods. afData and afVolume are read from index 0.
            If (lNumRec < (nPeriods + 1)) Then
                Exit Function
            End If

            If (nPeriods <= 0) Then
                Exit Function
            End If


            afClose = afData
            afVol = afVolume
            ' ReDim without Preserve discards whatever afValues held.
            ReDim afValues(lNumRec - 1)

            For nRec = 0 To lNumRec - 1

                'convert close to price * volume for money flow
                afRawFlow(nRec) = afClose(nRec) * afVol(nRec)

                'Use the first n periods values as a base
                afValues(nRec) = dMoneyFlow

                If (nRec < nPeriods) Then
                    'apply money flow to each record, starting with the n-th
                    dMoneyFlow += afRawFlow(nRec) * dMultiplier
                Else
                    'Include current money flow amount, and exclude trailing money flow amount
                    dMoneyFlow += (afRawFlow(nRec) * dMultiplier) - (afRawFlow(nRec - nPeriods) * dMultiplier)
                End If

            Next nRec


            indCalculateMoneyFlow = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function
    '=============================================================================

End Class
