' Detects saucer bottoms (long) and rounded tops (short) in a price series and draws a fitted
' parabola over each one. FindPatterns does the search and appends each hit through AddPattern,
' which stores the length, pivot position and lead-in distance and builds the pattern key;
' CalculateMeasurements supplies the length. FindAllPatterns runs that search over the whole
' series and turns the results into pattern data with record indexes, term and codes.
' PlotAllPatterns runs FindAllPatterns and hands each pattern to PlotSpecificPattern, which refits
' the curve from prices. The SystemRun flag and the shared parameter array tie these together:
' unless SystemRun is set, FindPatterns overwrites parameters 0 to 2 with its own presets before
' each pass.
Imports ZenveLor

Public Class CPatternSaucer3
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' Registers the name and code and the two plot series: index 0 is Rounded Top and index 1 is
    ''' Saucer, which PlotSpecificPattern picks by direction. It also sets four parameters with
    ''' defaults of a 3 ATR band, 10 to 100 bars and a 2 ATR lead-in, plus three measurement names
    ''' in the order AddPattern fills afMeasurements 0 to 2.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Saucers", "SAU3", "Saucers (long) and rounded tops (short): a narrow band of closes after a move away from the 14-day average, with a parabola fitted over it.")
        InitializeDisplaySettings(2, New String() {"Rounded Top", "Saucer"})
        InitializeParameters(4, New String() {"Band Width (ATR)", "Minimum Length", "Maximum Length", "Lead-in Height (ATR)"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, _
                             New Single() {3, 10, 100, 2})
        ' All four parameters are editable; ParameterEditable reads this array and checks the
        ' index against its bounds.
        mabParmIsEditable = New Boolean() {True, True, True, True}
        InitializeSystemMeasurements(3, New String() {"Length", "Pivot Position", "Anchor Distance"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    Private mabParmIsEditable() As Boolean
    ''' <summary>
    ''' When True, FindPatterns keeps the caller's parameter values and runs only the first pass;
    ''' when False it overwrites parameters 0 to 2 with two preset passes.
    ''' </summary>
    Private mbSystemRun As Boolean

    ''' <summary>
    ''' Accepts the parameters only when the maximum length is at least the minimum length and all
    ''' four values are zero or more. The length check comes first, so its message wins when both
    ''' checks fail. Exceptions that pass the native filter are logged, and the function then
    ''' returns False by default.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE_NAME As String = "ValidParameters"
        Dim sNativeInfo As String = String.Empty

        Try


            If mafParamValue(2) < mafParamValue(1) Then
                sErrorDescription = "Max Length can't be smaller than Min Length!"
                Return False
            End If
            If mafParamValue(0) >= 0 And mafParamValue(1) >= 0 And mafParamValue(2) >= 0 And mafParamValue(3) >= 0 Then
                Return True
            Else
                sErrorDescription = "Not all parameters are set!"
                Return False
            End If

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Const sPROCEDURE_NAME As String = "PatternDescriptionFromCode"
        Dim sNativeInfo As String = String.Empty

        Try

            ' Only the two codes built as "S" plus L or S are known; any other code falls through
            ' and returns Nothing.
            Select Case sCode
                Case "SL"
                    Return "Saucer"
                Case "SS"
                    Return "Rounded Top"
            End Select

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Const sPROCEDURE_NAME As String = "GetAllPatternCodes"
        Dim sNativeInfo As String = String.Empty

        Try

            ' These are the same codes FindAllPatterns writes to sPatternCode.
            Return New String() {"SL", "SS"}

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Const sPROCEDURE_NAME As String = "GetPatternCodeFromKey"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sPatternType As String, sPatternCode As String, sSpecs As String, sTermCode As String

            ' Only the pattern-code part of the parsed key is returned; the type, specs and term
            ' parts are discarded.
            Call modPatternUtils.ParseThePatternKey(sKey, sPatternType, sPatternCode, sSpecs, sTermCode)

            Return sPatternCode

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Property SystemRun() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "SystemRun-Get"
            Dim sNativeInfo As String = String.Empty

            Try

                Return mbSystemRun

            Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbSystemRun = Value
        End Set
    End Property

    ''' <summary>
    ''' Scans each candidate end record and looks for a trailing window of minimum length that fits
    ''' inside a narrow band. For each such window it walks back to the first qualifying start bar
    ''' and requires the lead-in to sit far enough from the 14-period average. It also requires the
    ''' middle third to stay within the band, then appends a result. New results go after any
    ''' already in atResults.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As ZenveLor.CPatternBase.TypePatternResult()
        Const sPROCEDURE_NAME As String = "FindPatterns"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim adDates() As Date, afClose() As Single, afOpen() As Single, afMovAvg() As Single, nNumRec As Integer, nLength As Integer
            Dim nMovAvgLen As Integer, fStartHeight As Single, nXSupport As Integer, nXResistance As Integer
            Dim bPassed As Boolean
            Dim fFinalLowerSlope As Single, fFinalHigherSlope As Single, fStartHeightMult As Single, nMaxLength As Integer, nMinLength As Integer, nMaxPivotDistance As Single
            Dim nType As Integer, nCurrStartRec As Integer, nCurrEndRec As Integer, nNumPatterns As Integer

            Dim nXLowPivot As Integer, fLowPivot As Single, nXHighPivot As Integer, fHighPivot As Single, oCurrDP As COTDPBase = oDP

            nMovAvgLen = 14
            ' Counting the existing results lets AddPattern append after them instead of
            ' overwriting them.
            If atResults IsNot Nothing Then nNumPatterns = atResults.Length

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing
            nNumRec = oDP.NumRec
            adDates = oDP.ArrDate
            afOpen = oDP.ArrOpen
            afClose = oDP.ArrClose

            ' Computes a 14-period simple average of closes over the whole series; the lead-in
            ' test compares a start bar's close with it.
            Call oIndicatorLib.indSimpleMovAvg(0, nNumRec, afClose, nMovAvgLen, afMovAvg)

            ' Pass 0 looks for shorter patterns, and pass 1 for longer ones with a wider band.
            For nType = 0 To 1

                If mbSystemRun And nType = 1 Then Exit For

                ' These presets write into the shared parameter array, so after a non-system run
                ' the parameters keep the pass-1 values of 4, 50 and 250. Parameter 3, the lead-in
                ' height, is never overwritten.
                If Not mbSystemRun Then
                    If nType = 0 Then
                        mafParamValue(0) = 3
                        mafParamValue(1) = 10
                        mafParamValue(2) = 100
                    Else
                        mafParamValue(0) = 4
                        mafParamValue(1) = 50
                        mafParamValue(2) = 250
                    End If
                End If

                ' Starting no earlier than the minimum length keeps nCurrStartRec at zero or more.
                ' With a minimum of 10 and nStartRec 0, the first end record is 10 and its window
                ' covers records 0 to 10.
                For nCurrEndRec = Math.Max(nStartRec, CInt(mafParamValue(1))) To Math.Min(nEndRec, nNumRec - 1)
                    nCurrStartRec = nCurrEndRec - CInt(mafParamValue(1))
                    ' Finds the high and low pivots (indexes and values) of the open/close bodies
                    ' in the window; both branches below compare against these.
                    Call modPatternUtils.FindSupportResistance(afOpen, afClose, nCurrStartRec, nCurrEndRec, nXHighPivot, fHighPivot, nXLowPivot, fLowPivot)
                    ' Band test in ATR units: with an ATR of 1.2 at the end record and a width of
                    ' 3, the pivots must lie less than 3.6 apart.
                    If Math.Abs(fHighPivot - fLowPivot) < oDP.ATR(nCurrEndRec) * mafParamValue(0) Then

                        ' Closing above fLowPivot selects the long case. The short case is tried
                        ' only when this test fails, so one end record never yields both
                        ' directions.
                        If afClose(nCurrEndRec) > fLowPivot Then
                            ' We have an uptrend
                            For nXSupport = nCurrStartRec To Math.Max(nCurrEndRec - CInt(mafParamValue(2)), 1) Step -1
                                ' Walks backward from the window start, going no further than the
                                ' maximum length before the end and never below record 1, so index
                                ' nXSupport - 1 stays valid. The first bar whose previous body
                                ' meets this pivot test is the only candidate start evaluated,
                                ' because every path through this block leaves the loop.
                                If Math.Max(afOpen(nXSupport - 1), afClose(nXSupport - 1)) >= fLowPivot Or Math.Min(afOpen(nXSupport - 1), afClose(nXSupport - 1)) <= fHighPivot Then
                                    ' For the long case, lead-in height is how far this bar's
                                    ' close sits below the 14-period average, in price units. With
                                    ' a lead-in of 2 and an ATR of 1.5, the close must be more
                                    ' than 3.0 below the average, or the scan for this end record
                                    ' stops.
                                    fStartHeight = afMovAvg(nXSupport) - afClose(nXSupport)

                                    ' Now let's see if this start increase is enough..
                                    ' If not there's no point in looking further, be it a saucer or a handle
                                    If fStartHeight <= mafParamValue(3) * oDP.ATR(nXSupport) Then Exit For

                                    ' nLength comes back as the end record minus the start record;
                                    ' the pivot arguments are passed by value, so the window
                                    ' pivots stay unchanged.
                                    Call CalculateMeasurements(oDP, afClose, afOpen, nXSupport, nCurrEndRec, nXHighPivot, fHighPivot, nXLowPivot, fLowPivot, nLength, fFinalLowerSlope, fFinalHigherSlope, fStartHeightMult, nMaxLength, nMinLength)
                                    ' Pivot position is where the high pivot falls within the
                                    ' pattern, as a fraction of its length: start 100, end 140 and
                                    ' high pivot 120 give 20 / 40 = 0.5.
                                    nMaxPivotDistance = (nXHighPivot - nXSupport) / nLength
                                    bPassed = True

                                    ' Checks the middle third. nLength / 3 is fractional and the
                                    ' bounds are rounded to integers, so for start 100 and length
                                    ' 40 the bars checked are 113 to 127.
                                    For nXResistance = nXSupport + nLength / 3 To nCurrEndRec - nLength / 3
                                        ' Every bar in that range must have its body top at or
                                        ' below the level two-thirds of the way from fHighPivot to
                                        ' fLowPivot; a single failure clears bPassed for good.
                                        bPassed = bPassed And (Math.Max(afOpen(nXResistance), afClose(nXResistance)) <= fHighPivot + (fLowPivot - fHighPivot) / 3 * 2)
                                    Next

                                    If bPassed Then
                                        ' The anchor distance recorded is the raw price gap
                                        ' fStartHeight, not the ATR multiple from
                                        ' CalculateMeasurements.
                                        Call AddPattern(atResults, nNumPatterns, adDates(nXSupport), adDates(nCurrEndRec), enuSignalSign.enuLong, nLength, nMaxPivotDistance, fStartHeight)
                                    End If

                                    ' If it is not a saucer, it's not anything, so no need to look further
                                    Exit For
                                End If
                            Next
                        ElseIf afClose(nCurrEndRec) < fHighPivot Then
                            ' We have a downtrend
                            For nXResistance = nCurrStartRec To Math.Max(nCurrEndRec - CInt(mafParamValue(2)), 1) Step -1
                                ' Mirrors the long scan, with the same backward range and the same
                                ' pivot test on the previous bar.
                                If Math.Max(afOpen(nXResistance - 1), afClose(nXResistance - 1)) >= fLowPivot Or Math.Min(afOpen(nXResistance - 1), afClose(nXResistance - 1)) <= fHighPivot Then
                                    ' For the short case the lead-in is the close above the
                                    ' average, so the sign is reversed.
                                    fStartHeight = afClose(nXResistance) - afMovAvg(nXResistance)

                                    ' Now let's see if this start increase is enough..
                                    ' If not there's no point in looking further, be it a saucer or a roof
                                    If fStartHeight <= mafParamValue(3) * oDP.ATR(nXResistance) Then Exit For

                                    Call CalculateMeasurements(oDP, afClose, afOpen, nXResistance, nCurrEndRec, nXHighPivot, fHighPivot, nXLowPivot, fLowPivot, nLength, fFinalLowerSlope, fFinalHigherSlope, fStartHeightMult, nMaxLength, nMinLength)
                                    ' Pivot position uses the low pivot here, measured from the
                                    ' start bar as a fraction of the length.
                                    nMaxPivotDistance = (nXLowPivot - nXResistance) / nLength
                                    bPassed = True
                                    ' In the middle third, each body bottom must stay at or above
                                    ' the level two-thirds of the way from fLowPivot toward
                                    ' fHighPivot.
                                    For nXSupport = nXResistance + nLength / 3 To nCurrEndRec - nLength / 3
                                        bPassed = bPassed And (Math.Min(afOpen(nXSupport), afClose(nXSupport)) >= fLowPivot - (fLowPivot - fHighPivot) / 3 * 2)
                                    Next

                                    If bPassed Then
                                        Call AddPattern(atResults, nNumPatterns, adDates(nXResistance), adDates(nCurrEndRec), enuSignalSign.enuShort, nLength, nMaxPivotDistance, fStartHeight)
                                    End If
                                    ' Whether or not the shape passed, only this first candidate
                                    ' start is tried for this end record.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next nCurrEndRec
            Next nType

            If atResults Is Nothing Then Return Nothing

            ' Hands the full accumulated list, including any results passed in, to the shared
            ' clean-up routine and returns what it gives back.
            Return modPatternUtils.EliminateMultiplePatterns(atResults)

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs FindPatterns over every record with no prior results and converts each result into
    ''' pattern data. Each entry gets record indexes, a term and the code parts that AddPattern also
    ''' uses for its key.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As ZenveLor.CPatternBase.TypePatternData()
        Const sPROCEDURE_NAME As String = "FindAllPatterns"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim atPatterns() As ZenveLor.CPatternBase.TypePatternData, atResults() As ZenveLor.CPatternBase.TypePatternResult, nLength As Integer, i As Integer

            Dim oImpDP As COTDPBase = oDP

            atResults = FindPatterns(oDP, oIndicatorLib, atResults, 0, oDP.NumRec - 1)
            If atResults Is Nothing Then Return Nothing

            ReDim Preserve atPatterns(atResults.Length - 1)
            For Each tResult As ZenveLor.CPatternBase.TypePatternResult In atResults
                With atPatterns(i)
                    .nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed
                    ' Record indexes are recovered from the stored dates, because the results
                    ' carry only dates.
                    .nStartRec = oDP.FindRecordByDate(tResult.dStartDate)
                    .dStartDate = tResult.dStartDate
                    .nEndRec = oDP.FindRecordByDate(tResult.dEndDate)
                    .dEndDate = tResult.dEndDate
                    .nDirection = tResult.nDirection
                    ' The term thresholds match AddPattern: 16 bars or fewer is short and 33 or
                    ' more is long, so 20 bars is medium.
                    nLength = .nEndRec - .nStartRec

                    If nLength <= 16 Then
                        .nTerm = ZenveLor.enuTerm.enuTermShort
                    ElseIf nLength >= 33 Then
                        .nTerm = ZenveLor.enuTerm.enuTermLong
                    Else
                        .nTerm = ZenveLor.enuTerm.enuTermMedium
                    End If

                    Dim sDirCode As String
                    If .nDirection = enuSignalSign.enuLong Then
                        sDirCode = "L"
                    Else
                        sDirCode = "S"
                    End If

                    ' Gives SL or SS, the codes listed by GetAllPatternCodes.
                    atPatterns(i).sPatternCode = "S" & sDirCode
                    ' Length bucket: CInt rounds to the nearest integer, so lengths 12, 13 and 40
                    ' give 2, 3 and 8.
                    atPatterns(i).sSlopeCode = CInt(tResult.afMeasurements(0) / 5)
                    ' The time code joins the discretized pivot position and anchor distance, the
                    ' same pair AddPattern puts into the key.
                    atPatterns(i).sTimeCode = modPatternUtils.DiscretizeLength(tResult.afMeasurements(1), 1) & modPatternUtils.DiscretizeLength(tResult.afMeasurements(2), 1)
                End With
                i = i + 1
            Next

            Return atPatterns

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Re-runs detection on the full series, then draws each pattern found. Only the direction and
    ''' the record range are passed on, since PlotSpecificPattern refits its curve from prices.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Const sPROCEDURE_NAME As String = "PlotAllPatterns"
        Dim sNativeInfo As String = String.Empty

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return
            Dim atAllPatterns() As ZenveLor.CPatternBase.TypePatternData, i As Integer

            atAllPatterns = FindAllPatterns(oDP, oIndicatorLib)

            If atAllPatterns Is Nothing OrElse atAllPatterns.Length = 0 Then Return

            For i = 0 To atAllPatterns.Length - 1
                With atAllPatterns(i)
                    Dim tResult As ZenveLor.CPatternBase.TypePatternResult
                    tResult.nDirection = .nDirection
                    Call PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, .nStartRec, .nEndRec)
                    ' In Visual Basic, a structure declared inside a loop without an initializer
                    ' keeps its value between iterations, so it is reset here before the next
                    ' pattern.
                    tResult = Nothing
                End With
            Next

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ''' <summary>
    ''' Fits a parabola y = a x² + b x + c over the record range through the body edge at each end
    ''' and a pivot in between. It then plots the curve as a price indicator with the style for the
    ''' pattern's direction.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal tResult As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Const sPROCEDURE_NAME As String = "PlotSpecificPattern"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afOpen() As Single, afClose() As Single, afPlot() As Single, bIsLong As Boolean, fLeftPivot As Single, fRightSideRadius As Single
            Dim fStartValue As Single, fSideValue As Single, nArrayColumn As Integer, nCounter As Integer, nSideDistance As Integer, nXLowPivot As Integer, fLowPivot As Single
            Dim nXHighPivot As Integer, fHighPivot As Single
            Dim fPivot As Single, fPivotSlope As Single, fPivotIntercept As Single, fPivotOffset As Single, fRightSlope As Single, nRightPivotDistance As Integer

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return

            afOpen = oDP.ArrOpen
            afClose = oDP.ArrClose
            bIsLong = (tResult.nDirection = ZenveLor.CPatternBase.enuSignalSign.enuLong)
            ' Display index 1 is the Saucer series and 0 the Rounded Top, in the order given to
            ' InitializeDisplaySettings.
            nArrayColumn = IIf(bIsLong, 1, 0)

            Call modPatternUtils.FindSupportResistance(afOpen, afClose, nStartRec, nEndRec, nXHighPivot, fHighPivot, nXLowPivot, fLowPivot)

            ' Long patterns use the high pivot as the middle point and short ones the low pivot,
            ' as in FindPatterns.
            nRightPivotDistance = IIf(bIsLong, nXHighPivot, nXLowPivot)
            fPivot = IIf(bIsLong, fHighPivot, fLowPivot)

            ' nSideDistance from this fit is the bar at which the first curve is checked below.
            Call modPatternUtils.FitTrendline(afOpen, afClose, nStartRec, nEndRec, nRightPivotDistance, fPivot, oDP.TickSize, bIsLong, fLeftPivot, fRightSideRadius, fStartValue, fSideValue, nSideDistance)

            'Determine the trendline equation and the values of the 3 points
            Dim fDX2a As Single, fDXa As Single, fDa As Single, fDX2b As Single, fDXb As Single, fDb As Single
            Dim fDX2c As Single, fDXc As Single, fDc As Single, fDYa As Single, fDYb As Single, fDYc As Single
            ' Each row of the 3×3 system is (x², x, 1) for one point, where x is the absolute
            ' record index.
            fDX2a = nStartRec ^ 2
            fDXa = nStartRec
            fDa = 1

            fDX2b = nRightPivotDistance ^ 2
            fDXb = nRightPivotDistance
            fDb = 1

            fDX2c = nEndRec ^ 2
            fDXc = nEndRec
            fDc = 1

            ' The end-point y values are the body bottom for long patterns and the body top for
            ' short ones.
            fDYa = IIf(bIsLong, Math.Min(afOpen(nStartRec), afClose(nStartRec)), Math.Max(afOpen(nStartRec), afClose(nStartRec)))
            fDYb = fPivot
            fDYc = IIf(bIsLong, Math.Min(afOpen(nEndRec), afClose(nEndRec)), Math.Max(afOpen(nEndRec), afClose(nEndRec)))

            ' Solves for a, b and c; for example, the points (0, 10), (5, 8) and (10, 10) give a =
            ' 0.08, b = -0.8 and c = 10.
            Call modPatternUtils.Cramer(fDX2a, fDXa, fDa, fDX2b, fDXb, fDb, fDX2c, fDXc, fDc, fDYa, fDYb, fDYc, fPivotSlope, fPivotIntercept, fPivotOffset)

            fRightSlope = fPivotSlope * nSideDistance ^ 2 + fPivotIntercept * nSideDistance + fPivotOffset
            ' If the side bar's body edge lies on the far side of the curve (above it for long,
            ' below it for short), or the curve is exactly zero there, that bar's body edge
            ' replaces the middle point and the system is solved again.
            If IIf(bIsLong, Math.Min(afOpen(nSideDistance), afClose(nSideDistance)) > fRightSlope, Math.Max(afOpen(nSideDistance), afClose(nSideDistance)) < fRightSlope) OrElse fRightSlope = 0 Then
                fDX2b = nSideDistance ^ 2
                fDXb = nSideDistance
                fDYb = IIf(bIsLong, Math.Min(afOpen(nSideDistance), afClose(nSideDistance)), Math.Max(afOpen(nSideDistance), afClose(nSideDistance)))

                Call modPatternUtils.Cramer(fDX2a, fDXa, fDa, fDX2b, fDXb, fDb, fDX2c, fDXc, fDc, fDYa, fDYb, fDYc, fPivotSlope, fPivotIntercept, fPivotOffset)
            End If
            ' Sized to nEndRec so absolute record indexes can be used; entries before nStartRec
            ' stay zero and lie outside the plotted range.
            ReDim afPlot(nEndRec)
            For nCounter = nStartRec To nEndRec
                afPlot(nCounter) = fPivotSlope * nCounter ^ 2 + fPivotIntercept * nCounter + fPivotOffset
            Next
            oPlot.PlotPriceIndicator(nStartRec, nEndRec, afPlot, manLineColor(nArrayColumn), manLineStyle(nArrayColumn), manLineWidth(nArrayColumn))

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fits one trendline through each given pivot over the range, the first with the long flag and
    ''' the second with the short flag, and returns their slopes. It also returns the absolute
    ''' difference of the two fits' start values divided by the ATR at the start record, plus each
    ''' fit's side-distance output through the last two arguments.
    ''' </summary>
    Private Sub CalculateMeasurements(ByVal oDP As ZenveLor.CNSDPBase, ByVal afClose() As Single, ByVal afOpen() As Single, _
                                      ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                      ByVal nXSupport As Integer, ByVal fSupport As Single, _
                                      ByVal nXResistance As Integer, ByVal fResistance As Single, _
                                      ByRef nLength As Integer, ByRef fLowerSlope As Single, _
                                      ByRef fHigherSlope As Single, ByRef fStartHeight As Single, ByRef nHighPivot As Integer, ByRef nLowPivot As Integer)
        nLength = nEndRec - nStartRec
        Dim fResistanceStart As Single, fSupportStart As Single, fResistanceSide As Single, fSupportSide As Single
        fLowerSlope = modPatternUtils.FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXSupport, fSupport, oDP.TickSize, True, 0, 0, fSupportStart, fSupportSide, nLowPivot)
        fHigherSlope = modPatternUtils.FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXResistance, fResistance, oDP.TickSize, False, 0, 0, fResistanceStart, fResistanceSide, nHighPivot)
        ' For example, start values of 105 and 101 with an ATR of 2 give 2.0.
        fStartHeight = Math.Abs((fResistanceStart - fSupportStart) / oDP.ATR(nStartRec))
    End Sub

    ''' <summary>
    ''' Grows the result array by one, fills the new entry and advances nNumPatterns, which the
    ''' caller keeps as the count of filled entries.
    ''' </summary>
    Private Sub AddPattern(ByRef atResults() As ZenveLor.CPatternBase.TypePatternResult, ByRef nNumPatterns As Integer, _
                           ByVal dStartDate As Date, ByVal dEndDate As Date, _
                           ByVal nDirection As ZenveLor.CPatternBase.enuSignalSign, ByVal nLength As Integer, _
                           ByVal fPivotPosition As Single, ByVal fAnchorDistance As Single)
        ReDim Preserve atResults(nNumPatterns)
        ' ReDim takes an upper bound, so the measurement array has NumMeasurements + 1 slots;
        ' slots 0 to 2 are filled below.
        ReDim atResults(nNumPatterns).afMeasurements(NumMeasurements)
        atResults(nNumPatterns).sPatternName = msName
        atResults(nNumPatterns).dStartDate = dStartDate
        atResults(nNumPatterns).dEndDate = dEndDate
        atResults(nNumPatterns).dFormDate = dEndDate
        Dim nTerm As ZenveLor.enuTerm, sPatternKey As String, sDirCode As String
        If nDirection = ZenveLor.CPatternBase.enuSignalSign.enuLong Then
            atResults(nNumPatterns).nDirection = ZenveLor.CPatternBase.enuSignalSign.enuLong
            atResults(nNumPatterns).sDescription = "Saucer"
            sDirCode = "L"
        Else
            atResults(nNumPatterns).nDirection = ZenveLor.CPatternBase.enuSignalSign.enuShort
            atResults(nNumPatterns).sDescription = "Rounded Top"
            sDirCode = "S"
        End If
        atResults(nNumPatterns).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed
        atResults(nNumPatterns).afMeasurements(0) = nLength
        atResults(nNumPatterns).afMeasurements(1) = fPivotPosition
        atResults(nNumPatterns).afMeasurements(2) = fAnchorDistance

        ' Length 16 is short, 17 to 32 is medium and 33 or more is long.
        If nLength <= 16 Then
            nTerm = ZenveLor.enuTerm.enuTermShort
        ElseIf nLength >= 33 Then
            nTerm = ZenveLor.enuTerm.enuTermLong
        Else
            nTerm = ZenveLor.enuTerm.enuTermMedium
        End If
        atResults(nNumPatterns).nTerm = nTerm
        ' The key combines the term, the code SL or SS, the length bucket CInt(length / 5) and the
        ' discretized pivot position and anchor distance. These are the same parts FindAllPatterns
        ' writes into its pattern data.
        sPatternKey = MakePatternKey(nTerm, "S" & sDirCode, CInt(nLength / 5), modPatternUtils.DiscretizeLength(fPivotPosition, 1) & modPatternUtils.DiscretizeLength(fAnchorDistance, 1))
        atResults(nNumPatterns).sPatternKey = sPatternKey
        atResults(nNumPatterns).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed
        atResults(nNumPatterns).bCPRM3 = True

        ' Incremented last, so the next call writes the next index.
        nNumPatterns = nNumPatterns + 1
    End Sub

    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Const sPROCEDURE_NAME As String = "ParameterEditable-Get"
            Dim sNativeInfo As String = String.Empty

            Try

                ' Out-of-range indexes report not editable rather than raising an error.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then Return False
                Return mabParmIsEditable(nIndex)

            Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Const sPROCEDURE_NAME As String = "CalculateSystemMeasurements"
        Dim sNativeInfo As String = String.Empty

        Try

            ' No system measurements are computed; callers get Nothing.
            Return Nothing

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "UsesTerm-Get"
            Dim sNativeInfo As String = String.Empty

            Try

                ' Results are classified as short, medium or long term by their length.
                Return True

            Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


End Class
