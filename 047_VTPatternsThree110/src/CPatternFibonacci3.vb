' Scans price records for closes that cross one of three levels set between a swing's two pivots,
' records each hit as a bullish or bearish pattern, and can plot them. FindPatterns does the scan
' and calls AddPattern for each hit. FindAllPatterns runs the scan over every record and turns the
' results into pattern data with codes, and PlotAllPatterns redraws each result through
' PlotSpecificPattern. The parameter array set up in the constructor drives the scan. SystemRun
' chooses between one pass with the user's lengths and two fixed passes that overwrite those
' lengths. The codes "38", "50" and "62" tie together the ratio enum, the descriptions and the
' pattern keys.
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternFibonacci3
    Inherits CPatternBase

    Public Sub New()
        ' Registers the name, the short code and the text shown to the user. Two display slots
        ' follow, index 0 Bearish and index 1 Bullish, and PlotSpecificPattern picks its line
        ' style by that index.
        InitializeDescription("Fibonacci", "FIB3", "Closes crossing the 38, 50 or 62 percent level between a swing's support and resistance, in short, intermediate and long swings.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Six parameters with these defaults: index 0 is the ratio filter (All), 1 and 2 are the
        ' minimum and maximum length in records (10 and 100), and 3 to 5 are the minimum heights
        ' in ATRs for short, intermediate and long swings (2, 3, 4). FindPatterns reads them by
        ' these indexes.
        InitializeParameters(6, New String() {"Ratio", "Minimum Length", "Maximum Length", "Short Minimum Height (ATR)", "Intermediate Minimum Height (ATR)", "Long Minimum Height (ATR)"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {enuRatio.All, 10, 100, 2, 3, 4})
        ' All six parameters are editable. NumUserParms and ParameterEditable read this array, so
        ' its length must stay in step with the parameter count.
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True}
        ' Lets parameter 0 be picked from enuRatio. FindPatterns converts the stored Single back
        ' to enuRatio.
        InitializeParameterEnum(0, GetType(enuRatio))
        ' Four measurement names. They match the slots AddPattern fills in afMeasurements: 0
        ' length, 1 pivot position, 2 height in ATRs, 3 ratio enum value.
        InitializeSystemMeasurements(4, New String() {"Length", "Pivot Position", "Height", "Ratio"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    Public mabParmIsEditable() As Boolean

    ''' <summary>
    ''' Enum values are stored as Singles in measurement 3 and become the first digit of the slope
    ''' code. The values 1, 2 and 3 map to the codes "38", "50" and "62" in FindAllPatterns.
    ''' </summary>
    Private Enum enuRatio
        All = 0
        ThirtyEight = 1
        Fifty = 2
        SixtyTwo = 3
    End Enum

    ''' <summary>
    ''' Read by FindPatterns to choose between a single pass with the user's lengths and the two
    ''' fixed short and long passes.
    ''' </summary>
    Private mbSystemRun As Boolean

    ''' <summary>
    ''' Description texts. AddPattern and PatternDescriptionFromCode both use them, so the two
    ''' always report the same text for a code.
    ''' </summary>
    Private Const THIRTYEIGHT As String = "38 % Retracement"
    Private Const FIFTY As String = "50 % Retracement"
    Private Const SIXTYTWO As String = "62 % Retracement"

    ''' <summary>
    ''' Fails when the maximum length is below the minimum. Otherwise it passes only if parameters
    ''' 0, 1, 3, 4 and 5 are all non-negative. For example, min 10 and max 5 gives the length
    ''' message.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeError As String = String.Empty

        Try

            If mafParamValue(2) < mafParamValue(1) Then
                sErrorDescription = "Max Length can't be smaller than Min Length!"
                Return False
            End If

            ' And evaluates every operand, which is harmless here because all operands are plain
            ' array reads.
            If mafParamValue(0) >= 0 And mafParamValue(1) >= 0 And mafParamValue(3) >= 0 And mafParamValue(4) >= 0 And mafParamValue(5) >= 0 Then
                Return True
            Else
                sErrorDescription = "Not all parameters are set!"
                Return False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps a pattern code back to its description. A code other than "38", "50" or "62" leaves
    ''' sDescription unset, so Nothing is returned.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sReturn As String
        Dim sNativeError As String = String.Empty
        Dim sDescription As String

        Try

            Select Case sCode
                Case "38"
                    sDescription = THIRTYEIGHT
                Case "50"
                    sDescription = FIFTY
                Case "62"
                    sDescription = SIXTYTWO
            End Select

            sReturn = sDescription
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Returns the three codes in the same order as the enuRatio values 1 to 3.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeError As String = String.Empty
        Dim asCodes(2) As String

        Try
            asCodes(0) = "38"
            asCodes(1) = "50"
            asCodes(2) = "62"

            Return asCodes
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try

    End Function

    ''' <summary>
    ''' Takes the pattern code field out of a key built by MakePatternKey in AddPattern. The term,
    ''' code, slope and time arguments follow the order in which AddPattern builds the key.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sReturn As String
        Dim sNativeError As String = String.Empty
        Dim sTerm As String
        Dim sPatternCode As String
        Dim sTimeCode As String
        Dim sSlopeCode As String

        Try

            ParseThePatternKey(sKey, sTerm, sPatternCode, sSlopeCode, sTimeCode)
            sReturn = sPatternCode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Counts the True flags in mabParmIsEditable. With the constructor's settings the count is 6.
    ''' </summary>
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sNativeError As String = String.Empty
            Dim nReturn As Integer
            Dim i As Integer
            Dim nCount As Integer

            Try
                For i = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(i) Then nCount = nCount + 1
                Next

                nReturn = nCount
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try

            Return nReturn
        End Get
    End Property

    ''' <summary>
    ''' When True, FindPatterns runs a single pass with the user's length parameters. When False, it
    ''' runs the two fixed passes.
    ''' </summary>
    Public Overrides Property SystemRun() As Boolean
        Get
            Dim bReturn As Boolean
            Dim sNativeError As String = String.Empty

            Try
                bReturn = mbSystemRun
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try

            Return bReturn
        End Get
        Set(ByVal Value As Boolean)
            mbSystemRun = Value
        End Set
    End Property

    ''' <summary>
    ''' For each end record it locates the swing pivots inside a window that reaches back by the
    ''' maximum length. It measures the swing height in ATRs against the threshold for the swing's
    ''' term, and tests whether the close crossed one of three levels between the pivots. Hits are
    ''' appended after any results passed in, and the combined array is returned after
    ''' EliminateMultiplePatterns.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim bConditions As Boolean
        Dim sNativeError As String = String.Empty
        Dim oDP2 As COTDPBase
        Dim adDate() As Date
        Dim afClose() As Single, afLow() As Single, afHigh() As Single
        Dim nNumRec As Integer
        Dim nNumPatterns As Integer
        Dim nStopLevelPeriod As Integer
        Dim nRec As Integer
        Dim nIndx As Integer
        Dim nStartIndx As Integer
        Dim nEndIndx As Integer
        Dim nMaxRec As Integer
        Dim nMinRec As Integer
        Dim nLength As Integer
        Dim nRun As Integer

        Dim fSupportHigh As Single
        Dim fResistanceLow As Single
        Dim fHeight As Single
        Dim fMinHeight As Single
        Dim fMaxHeight As Single
        Dim nRatio As enuRatio
        Dim afHighest() As Single, afLowest() As Single
        Dim fRetrPoint50 As Single
        Dim fRetrPoint20 As Single
        Dim fRetrPoint80 As Single

        Try

            oDP2 = oDP


            ' The look-back period for the lowest-low and highest-high arrays, which are used to
            ' confirm that the pivots and the prior bar are at an extreme.
            nStopLevelPeriod = 14

            If oDP Is Nothing Then Return Nothing
            If oDP.NumRec = 0 Then Return Nothing
            ' Counting starts at the length of the incoming array, so new hits are appended after
            ' the results already there.
            If atResults IsNot Nothing Then nNumPatterns = atResults.Length

            nNumRec = oDP.NumRec
            adDate = oDP.ArrDate
            afClose = oDP.ArrClose
            afLow = oDP.ArrLow
            afHigh = oDP.ArrHigh

            ' afLowest and afHighest are filled for the whole series once, before the record loop,
            ' and are then indexed at nRec - 1 and at the earlier pivot.
            oIndicatorLib.indLowestLow(0, nNumRec, afLow, nStopLevelPeriod, afLowest)
            oIndicatorLib.indHighestHigh(0, nNumRec, afHigh, nStopLevelPeriod, afHighest)

            'loop through "run" parameters to run only short or long version of the pattern, or both short and long version in one run
            For nRun = 0 To 1

                'quit if only writing Screen File out when SystemRun=True and run=1 (second run of "both" option, and this run is only to write the short data)
                If mbSystemRun = True And nRun = 1 Then Exit For
                'if not SystemRun use short version of the pattern on first pass and long version on second pass
                If Not mbSystemRun Then
                    ' These assignments overwrite the user's length parameters. After a non-system
                    ' call they are left at 17 and 100.
                    Select Case nRun
                        Case 0 'this is the first (short) pass
                            mafParamValue(1) = 10 'Pattern Length Min
                            mafParamValue(2) = 16 'Pattern Length Max
                        Case 1 'this is the second (long) pass
                            mafParamValue(1) = 17 'Pattern Length Min
                            mafParamValue(2) = 100 'Pattern Length Max
                    End Select
                End If

                ' The ratio filter is read again on each pass. Only its value decides which of the
                ' three crossings can be reported.
                nRatio = mafParamValue(0)
                ' Starting at least at the maximum length keeps nMaxRec = nRec - maxLength at or
                ' above 0, and keeps nRec - 1 valid. Example: nStartRec 0 with a maximum of 16
                ' starts the loop at record 16, whose window begins at record 0.
                nMinRec = Max(nStartRec, CInt(mafParamValue(2)))
                For nRec = nMinRec To nEndRec
                    nMaxRec = nRec - CInt(mafParamValue(2))
                    ' The window runs from nMaxRec to nRec. The two pivot indexes and the two
                    ' levels read after this call are what the rest of the loop works from.
                    FindSupportResistance(afHigh, afLow, nMaxRec, nRec, nStartIndx, fSupportHigh, nEndIndx, fResistanceLow)

                    ' nIndx is the earlier pivot, and the swing length runs from it to the current
                    ' record.
                    nIndx = Min(nStartIndx, nEndIndx)
                    nLength = nRec - nIndx

                    ' Height in ATRs. For example, levels 108 and 100 with an ATR of 2 give 4. A
                    ' non-positive ATR gives 0, which fails every threshold at or above 0.
                    fHeight = IIf(oDP.ATR(nRec) > 0, Abs(fSupportHigh - fResistanceLow) / oDP.ATR(nRec), 0)
                    ' The term thresholds must match AddPattern and FindAllPatterns: up to 16
                    ' records is short (parameter 3), 33 or more is long (parameter 5), and
                    ' anything in between is intermediate (parameter 4). Example: length 20 with
                    ' height 4 passes because 4 > 3.
                    Select Case True
                        Case nLength <= 16
                            bConditions = fHeight > mafParamValue(3)
                        Case nLength >= 33
                            bConditions = fHeight > mafParamValue(5)
                        Case Else
                            bConditions = fHeight > mafParamValue(4)
                    End Select


                    ' Three levels between the resistance value R and the support value S. With R
                    ' = 100 and S = 108, fRetrPoint50 = (300 + 540) / 8 = 105, fRetrPoint20 = 104
                    ' and fRetrPoint80 = (500 + 324) / 8 = 103.
                    fRetrPoint50 = (3 * fResistanceLow + 5 * fSupportHigh) / 8
                    fRetrPoint20 = (fResistanceLow + fSupportHigh) / 2
                    fRetrPoint80 = (5 * fResistanceLow + 3 * fSupportHigh) / 8


                    ' Pivot position as a fraction of the swing length, measured from the window
                    ' start. Bearish hits store the start-pivot fraction and bullish hits store
                    ' the end-pivot fraction.
                    fMaxHeight = (nStartIndx - nMaxRec) / nLength
                    fMinHeight = (nEndIndx - nMaxRec) / nLength

                    ' The minimum-length check uses parameter 1. The maximum length is already
                    ' enforced by the window size.
                    If bConditions And nLength >= mafParamValue(1) Then

                        ' Bullish needs the second pivot to come after the first, and both the
                        ' earlier pivot and the previous bar to have lows at or below their
                        ' look-back lowest low. The close must then cross upward between the
                        ' previous and the current record.
                        If (nEndIndx > nStartIndx) And afLow(nRec - 1) <= afLowest(nRec - 1) And afLow(nIndx) <= afLowest(nIndx) Then
                            'bullish
                            If (nRatio = enuRatio.All Or nRatio = enuRatio.SixtyTwo) AndAlso afClose(nRec) >= fRetrPoint50 And afClose(nRec - 1) < fRetrPoint50 Then
                                AddPattern(atResults, nNumPatterns, adDate(nStartIndx), adDate(nRec), 1, nLength, fMinHeight, fHeight, enuRatio.SixtyTwo)
                            ElseIf (nRatio = enuRatio.All Or nRatio = enuRatio.Fifty) AndAlso afClose(nRec) >= fRetrPoint20 And afClose(nRec - 1) < fRetrPoint20 Then
                                AddPattern(atResults, nNumPatterns, adDate(nStartIndx), adDate(nRec), 1, nLength, fMinHeight, fHeight, enuRatio.Fifty)
                            ElseIf (nRatio = enuRatio.All Or nRatio = enuRatio.ThirtyEight) AndAlso afClose(nRec) >= fRetrPoint80 And afClose(nRec - 1) < fRetrPoint80 Then
                                AddPattern(atResults, nNumPatterns, adDate(nStartIndx), adDate(nRec), 1, nLength, fMinHeight, fHeight, enuRatio.ThirtyEight)
                            End If
                        ElseIf (nEndIndx < nStartIndx) And afHigh(nRec - 1) >= afHighest(nRec - 1) And afHigh(nIndx) >= afHighest(nIndx) Then
                            'bearish
                            If (nRatio = enuRatio.All Or nRatio = enuRatio.ThirtyEight) AndAlso afClose(nRec) <= fRetrPoint50 And afClose(nRec - 1) > fRetrPoint50 Then
                                ' For a bearish hit the start date is the earlier pivot, nEndIndx,
                                ' so the stored span still equals nLength.
                                AddPattern(atResults, nNumPatterns, adDate(nEndIndx), adDate(nRec), -1, nLength, fMaxHeight, fHeight, enuRatio.ThirtyEight)
                            ElseIf (nRatio = enuRatio.All Or nRatio = enuRatio.Fifty) AndAlso afClose(nRec) <= fRetrPoint20 And afClose(nRec - 1) > fRetrPoint20 Then
                                AddPattern(atResults, nNumPatterns, adDate(nEndIndx), adDate(nRec), -1, nLength, fMaxHeight, fHeight, enuRatio.Fifty)
                            ElseIf (nRatio = enuRatio.All Or nRatio = enuRatio.SixtyTwo) AndAlso afClose(nRec) <= fRetrPoint80 And afClose(nRec - 1) > fRetrPoint80 Then
                                AddPattern(atResults, nNumPatterns, adDate(nEndIndx), adDate(nRec), -1, nLength, fMaxHeight, fHeight, enuRatio.SixtyTwo)
                            End If
                        End If
                    End If

                Next

            Next

            ' Still Nothing when nothing was passed in and no pass found a hit. atResults is a
            ' ByVal parameter, so the grown array reaches the caller only through this return.
            If atResults Is Nothing Then Return Nothing

            'eliminate patterns that are covered by others
            Return EliminateMultiplePatterns(atResults)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

    ''' <summary>
    ''' Scans every record with no prior results, then turns each result into pattern data. It
    ''' recovers the record indexes from the dates and rebuilds the term and codes from the
    ''' measurements.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sNativeError As String = String.Empty
        Dim atPatternData() As TypePatternData
        Dim oDP2 As COTDPBase

        Try

            oDP2 = oDP

            Dim atFoundPatterns() As TypePatternResult = FindPatterns(oDP, oIndicatorLib, Nothing, 0, oDP.NumRec - 1)
            Dim nNumPatterns As Integer

            If atFoundPatterns Is Nothing Then
                Return Nothing
            End If

            ' The output array has exactly one slot per found result. ReDim Preserve on an
            ' unassigned array simply allocates it.
            ReDim Preserve atPatternData(atFoundPatterns.Length - 1)

            Dim tResult As TypePatternResult
            Dim nLength As Integer
            For Each tResult In atFoundPatterns
                With atPatternData(nNumPatterns)
                    .nType = enuPatternType.enuPatternFormed
                    .nStartRec = oDP.FindRecordByDate(tResult.dStartDate)
                    .dStartDate = tResult.dStartDate
                    .nEndRec = oDP.FindRecordByDate(tResult.dEndDate)
                    .dEndDate = tResult.dEndDate
                    .nDirection = tResult.nDirection

                    ' For both directions the stored start date is the earlier pivot. This
                    ' difference therefore reproduces the scan's nLength, and the terms use the
                    ' same thresholds.
                    nLength = .nEndRec - .nStartRec

                    Select Case True
                        Case nLength <= 16
                            .nTerm = enuTerm.enuTermShort
                        Case nLength >= 33
                            .nTerm = enuTerm.enuTermLong
                        Case Else
                            .nTerm = enuTerm.enuTermMedium
                    End Select

                End With

                ' Measurement 3 holds the enuRatio value. A value outside 1 to 3 leaves the code
                ' empty.
                Select Case CInt(tResult.afMeasurements(3))
                    Case 1
                        atPatternData(nNumPatterns).sPatternCode = "38"
                    Case 2
                        atPatternData(nNumPatterns).sPatternCode = "50"
                    Case 3
                        atPatternData(nNumPatterns).sPatternCode = "62"
                End Select

                ' The slope code is the ratio digit followed by the rounded height, so ratio 2
                ' with height 5.4 gives "25". The time code is the discretized pivot position
                ' followed by CInt(length / 10). CInt rounds halves to even, so a length of 25
                ' gives 2 and a length of 35 gives 4. These match the key built in AddPattern.
                atPatternData(nNumPatterns).sSlopeCode = CInt(tResult.afMeasurements(3)) & CInt(tResult.afMeasurements(2))
                atPatternData(nNumPatterns).sTimeCode = DiscretizeLength(tResult.afMeasurements(1), 1) & CInt(tResult.afMeasurements(0) / 10)
                nNumPatterns = nNumPatterns + 1
            Next

            Return atPatternData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds all patterns, then redraws each one from its start and end records. Only the direction
    ''' is carried over, because PlotSpecificPattern recomputes the levels itself.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = String.Empty
        Dim atPatternData() As TypePatternData
        Dim tResult As TypePatternResult
        Dim nRec As Integer

        Try

            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            atPatternData = FindAllPatterns(oDP, oIndicatorLib)
            If atPatternData Is Nothing OrElse atPatternData.Length = 0 Then Exit Sub


            For nRec = 0 To atPatternData.Length - 1
                With atPatternData(nRec)
                    tResult = New TypePatternResult
                    tResult.nDirection = .nDirection
                    Call PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, .nStartRec, .nEndRec)
                    tResult = Nothing
                End With
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the pivots and levels over the given record range and draws three segments in the
    ''' style slot for the direction.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim afHigh() As Single, afLow() As Single
        Dim anX() As Integer, afY() As Single
        Dim fSupportMean As Single, fResistanceMean As Single
        Dim nFirstPivot As Integer, nSecondPivot As Integer
        Dim nLineIndex As Integer
        Dim sNativeError As String = String.Empty
        Try

            ReDim anX(1)
            ReDim afY(1)

            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow

            ' Index 1 (Bullish) for long signals and 0 (Bearish) for everything else, in the order
            ' set by InitializeDisplaySettings.
            nLineIndex = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)

            FindSupportResistance(afHigh, afLow, nStartRec, nEndRec, nFirstPivot, fSupportMean, nSecondPivot, fResistanceMean)

            ' First segment: a horizontal line at the support level, from the first pivot to the
            ' end record.
            anX(0) = nFirstPivot
            anX(1) = nEndRec
            afY(0) = fSupportMean
            afY(1) = afY(0)
            oPlot.PlotPricePolyLine(anX, afY, 2, manLineColor(nLineIndex), manLineStyle(nLineIndex), manLineWidth(nLineIndex))

            ' Second segment: only the start point changes, giving a horizontal line at the
            ' resistance level from the second pivot to the end record.
            anX(0) = nSecondPivot
            afY(0) = fResistanceMean
            afY(1) = afY(0)
            oPlot.PlotPricePolyLine(anX, afY, 2, manLineColor(nLineIndex), manLineStyle(nLineIndex), manLineWidth(nLineIndex))

            ' Third segment: both points are now at nEndRec, running from the resistance level to
            ' the support level, which draws a vertical line that joins the two levels at the end
            ' record.
            anX(0) = nEndRec
            afY(1) = fSupportMean
            oPlot.PlotPricePolyLine(anX, afY, 2, manLineColor(nLineIndex), manLineStyle(nLineIndex), manLineWidth(nLineIndex))


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one result, growing the array by one slot on each call. It fills the measurements,
    ''' description, term and key, then increments the caller's count through ByRef so the next call
    ''' writes the next slot.
    ''' </summary>
    Private Sub AddPattern(ByRef atResults() As TypePatternResult, ByRef nNumPatterns As Integer, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nDirection As enuSignalSign, ByVal nLength As Integer, ByVal fPivotPosition As Single, ByVal fHeight As Single, ByVal nRatio As enuRatio)
        Dim nTerm As enuTerm
        Dim sPatternName As String

        ReDim Preserve atResults(nNumPatterns)
        ' ReDim with an upper bound of NumMeasurements gives NumMeasurements + 1 slots. Indexes 0
        ' to 3 are written below.
        ReDim atResults(nNumPatterns).afMeasurements(NumMeasurements)

        atResults(nNumPatterns).sPatternName = msName
        atResults(nNumPatterns).dStartDate = dStartDate
        atResults(nNumPatterns).dEndDate = dEndDate
        atResults(nNumPatterns).dFormDate = dEndDate
        ' Any direction other than enuLong is stored as enuShort.
        If nDirection = enuSignalSign.enuLong Then
            atResults(nNumPatterns).nDirection = enuSignalSign.enuLong
        Else
            atResults(nNumPatterns).nDirection = enuSignalSign.enuShort
        End If
        atResults(nNumPatterns).nType = enuPatternType.enuPatternFormed
        atResults(nNumPatterns).afMeasurements(0) = nLength
        atResults(nNumPatterns).afMeasurements(1) = fPivotPosition
        atResults(nNumPatterns).afMeasurements(2) = fHeight
        atResults(nNumPatterns).afMeasurements(3) = nRatio

        Dim sDescription As String

        ' The ratio picks both the description and the pattern code. Every value FindPatterns
        ' passes is one of these three, so both are always set.
        Select Case nRatio
            Case enuRatio.ThirtyEight
                sDescription = THIRTYEIGHT
                sPatternName = "38"
            Case enuRatio.Fifty
                sDescription = FIFTY
                sPatternName = "50"
            Case enuRatio.SixtyTwo
                sDescription = SIXTYTWO
                sPatternName = "62"
        End Select

        atResults(nNumPatterns).sDescription = sDescription

        Dim sPatternKey As String

        ' These must be the same term limits FindPatterns used to choose the height threshold.
        Select Case True
            Case nLength <= 16
                nTerm = enuTerm.enuTermShort
            Case nLength >= 33
                nTerm = enuTerm.enuTermLong
            Case Else
                nTerm = enuTerm.enuTermMedium
        End Select

        atResults(nNumPatterns).nTerm = nTerm

        ' The slope and time parts are built the same way as in FindAllPatterns. Example: ratio 3,
        ' height 4.6, length 40 gives "35" and a time code ending in "4".
        sPatternKey = MakePatternKey(nTerm, sPatternName, CInt(nRatio) & CInt(fHeight), DiscretizeLength(fPivotPosition, 1) & CInt(nLength / 10))
        atResults(nNumPatterns).sPatternKey = sPatternKey

        atResults(nNumPatterns).bCPRM3 = True

        nNumPatterns = nNumPatterns + 1
    End Sub

    ''' <summary>
    ''' Returns False for any index outside the bounds of mabParmIsEditable. Otherwise it returns
    ''' that parameter's flag.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeError As String = String.Empty
            Dim bReturn As Boolean

            Try
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    bReturn = False
                    Exit Property
                End If

                bReturn = mabParmIsEditable(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try

            Return bReturn
        End Get
    End Property

    ''' <summary>
    ''' Always returns Nothing, so this pattern supplies no system measurements.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNativeError As String = String.Empty

        Try
            'if pattern is system target pattern calculate system measurements
            'define format of array and how will measurements be stored in screen file
            'USE ONLY FOR MEASUREMENTS THAT DON'T NEED TO BE CALCULATED IN REAL TIME, OTHERWISE MAIN SCAN WILL NOT WORK PROPERLY
            'EXAMPLE OF MEASUREMENTS THAT CAN BE CALCULATED HERE:
            '1. RUN-UP (IF SYSTEM DOESN'T USE IT IN SIGNAL RULES)
            'EXAMPLE OF MEASUREMENTS TO SKIP HERE: DRAW-DOWN, PROFIT TARGET, STOP, ETC.

            Return Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

    ''' <summary>
    ''' Always True. By the comment below, this keeps the main scan running through the end of the
    ''' test range after a signal.
    ''' </summary>
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            'System/Finder Run is terminated immediately after major signal has
            'been generated when parameter set UsesTerm=False. If UsesTerm=True
            'main SCAN will execute Trigger() function on every record through end of test range parm.
            'If Trigger() function is not empty it will generate tertiary (minor) signals
            Dim sNativeError As String = String.Empty
            Dim bReturn As Boolean

            Try
                bReturn = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try

            Return bReturn
        End Get
    End Property

End Class
