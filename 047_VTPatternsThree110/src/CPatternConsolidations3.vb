' Finds narrow consolidation bands in open and close prices, classifies their shape, and returns,
' lists or draws them through the pattern-base overrides. FindPatterns slides a window of Minimum
' Length bars and takes support and resistance from FindSupportResistance. When that band is
' narrower than Band Width times the ATR and the current close leaves it, the scan walks back to
' the bar after the last one whose body reached or crossed a bound. If the close at that start bar
' lies more than Lead-in Distance ATRs from a 14-bar simple moving average, CalculateMeasurements
' fits both bounds and AddPattern records, classifies and keys the result, dropping it when
' FilterSubpattern rejects the type. FindAllPatterns turns these results into record-based data,
' and PlotAllPatterns passes each to PlotSpecificPattern, which refits the lines and draws them
' with an anchor from FindAnchor.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Parameter values live in the mafParamValue array used throughout, indexed 0 to 4 in the order
''' given to InitializeParameters: type, band width, minimum length, maximum length, lead-in
''' distance.
''' </summary>
Public Class CPatternConsolidations3
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' The three display lines are indexed 0 bearish, 1 bullish and 2 trend line, and
    ''' PlotSpecificPattern relies on that order when it picks manLineColor, manLineStyle and
    ''' manLineWidth entries.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Consolidations", "CON3", "Narrow support and resistance bands of opens and closes, left by a close outside the band, classed by slope, height and the close against a 14-day average.")
        InitializeDisplaySettings(3, New String() {"Bearish", "Bullish", "Trend Line"})
        ' Defaults are All, a width of 3 ATR, lengths of 10 to 250 bars and a 1 ATR lead-in.
        ' Outside a system run FindPatterns replaces entries 1 to 3 on each pass, so only the type
        ' and lead-in defaults take effect there.
        InitializeParameters(5, New String() {"Consolidation Type", "Band Width (ATR)", "Minimum Length", "Maximum Length", "Lead-in Distance (ATR)"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, _
                             New Single() {enuConsolidationType.All, 3, 10, 250, 1})
        mabParmIsEditable = New Boolean() {True, True, True, True, True}
        ' The type parameter is offered as the enuConsolidationType values, which FilterSubpattern
        ' compares against.
        InitializeParameterEnum(0, GetType(enuConsolidationType))
        ' The six measurement names match afMeasurements indices 0 to 5 as AddPattern fills them;
        ' the start and end heights it also computes are not among them.
        InitializeSystemMeasurements(6, New String() {"Length", "Support Position", "Resistance Position", "Lower Slope", "Higher Slope", "Average Slope"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    ''' <summary>
    ''' Value 0 accepts every classification, and each other value selects one description constant
    ''' in FilterSubpattern. The value minus one is the index of the matching code in
    ''' GetAllPatternCodes, e.g. TriangleAscending = 4 matches index 3, "TA".
    ''' </summary>
    Private Enum enuConsolidationType
        All = 0
        Rectangle = 1
        RectangleTop = 2
        RectangleBottom = 3
        TriangleAscending = 4
        TriangleDescending = 5
        TriangleSymmetrical = 6
        WedgeRising = 7
        WedgeFalling = 8
        WedgeRisingContinuation = 9
        WedgeFallingContinuation = 10
        BroadeningTop = 11
        BroadeningBottom = 12
        BroadeningContinutation = 13
        BroadeningReversal = 14
        FlagRising = 15
        FlagFalling = 16
        FlagRisingReversal = 17
        FlagFallingReversal = 18
        FlagRisingContinuation = 19
        FlagFallingContinuation = 20
    End Enum

    ''' <summary>
    ''' One flag per parameter, all True, returned by the default ParameterEditable property.
    ''' </summary>
    Private mabParmIsEditable() As Boolean

    ''' <summary>
    ''' Set through SystemRun. When True, FindPatterns makes a single pass with the parameters as
    ''' configured instead of the two fixed parameter sets.
    ''' </summary>
    Private mbSystemRun As Boolean

    ''' <summary>
    ''' Descriptions produced by ClassifyConsolidation. FilterSubpattern compares against these
    ''' exact strings and PatternDescriptionFromCode returns them, so renaming one changes both
    ''' stored descriptions and filtering.
    ''' </summary>
    Private Const RECTANGLE As String = "Rectangle"
    Private Const RECTANGLE_TOP As String = "Rectangle Top"
    Private Const RECTANGLE_BOTTOM As String = "Rectangle Bottom"
    Private Const TRIANGLE_ASCENDING As String = "Triangle, Ascending"
    Private Const TRIANGLE_DESCENDING As String = "Triangle, Descending"
    Private Const TRIANGLE_SYMMETRICAL As String = "Triangle, Symmetrical"
    Private Const WEDGE_RISING As String = "Wedge, Rising"
    Private Const WEDGE_FALLING As String = "Wedge, Falling"
    Private Const WEDGE_RISING_CONT As String = "Wedge, Rising Continuation"
    Private Const WEDGE_FALLING_CONT As String = "Wedge, Falling Continuation"
    Private Const BROADENING_TOP As String = "Broadening Top"
    Private Const BROADENING_BOTTOM As String = "Broadening Bottom"
    Private Const BROADENING_CONT As String = "Broadening Continuation"
    Private Const BROADENING_REV As String = "Broadening Reversal"
    Private Const FLAG_RISING As String = "Flag, Rising"
    Private Const FLAG_FALLING As String = "Flag, Falling"
    Private Const FLAG_RISING_REV As String = "Flag, Rising Reversal"
    Private Const FLAG_FALLING_REV As String = "Flag, Falling Reversal"
    Private Const FLAG_RISING_CONT As String = "Flag, Rising Continuation"
    Private Const FLAG_FALLING_CONT As String = "Flag, Falling Continuation"

    ''' <summary>
    ''' First rejects a maximum length below the minimum, then requires every one of the five values
    ''' to be zero or greater; any negative value gives the not-all-set message.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' Overview:
        '     Assigns parameter valid flags.

        Dim sOptimizeDetails As String = String.Empty

        ' The When filter runs FilterNativeException first, and that call can fill
        ' sOptimizeDetails; an exception it rejects is not caught here and reaches the caller. A
        ' caught exception is logged and the member returns its type's default, here False. Every
        ' public member below uses the same handler.
        Try
            ' Example: a minimum of 60 and a maximum of 50 fail here, before the sign checks run.
            If mafParamValue(3) < mafParamValue(2) Then
                sErrorDescription = "Max Length can't be smaller than Min Length!"
                Return False
            End If

            ' Zero passes for every entry, including entry 0, where it means All.
            If mafParamValue(0) >= 0 And mafParamValue(1) >= 0 And mafParamValue(2) >= 0 And mafParamValue(3) >= 0 And mafParamValue(4) >= 0 Then
                Return True
            End If

            sErrorDescription = "Not all parameters are set!"
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps each key code built in ClassifyConsolidation back to its description. A code not in the
    ''' list leaves sDescriptor unassigned, so Nothing is returned.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        ' Overview:
        '     Pattern description based in pattern code.
        ' Inputs:
        '     sCode:              coded descriptors
        ' Returns:
        '     message string

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim sDescriptor As String

            Select Case sCode
                Case "R"
                    sDescriptor = RECTANGLE
                Case "RT"
                    sDescriptor = RECTANGLE_TOP
                Case "RB"
                    sDescriptor = RECTANGLE_BOTTOM
                Case "TA"
                    sDescriptor = TRIANGLE_ASCENDING
                Case "TD"
                    sDescriptor = TRIANGLE_DESCENDING
                Case "TS"
                    sDescriptor = TRIANGLE_SYMMETRICAL
                Case "WR"
                    sDescriptor = WEDGE_RISING
                Case "WF"
                    sDescriptor = WEDGE_FALLING
                Case "WRC"
                    sDescriptor = WEDGE_RISING_CONT
                Case "WFC"
                    sDescriptor = WEDGE_FALLING_CONT
                Case "BT"
                    sDescriptor = BROADENING_TOP
                Case "BB"
                    sDescriptor = BROADENING_BOTTOM
                Case "BC"
                    sDescriptor = BROADENING_CONT
                Case "BR"
                    sDescriptor = BROADENING_REV
                Case "FR"
                    sDescriptor = FLAG_RISING
                Case "FF"
                    sDescriptor = FLAG_FALLING
                Case "FRR"
                    sDescriptor = FLAG_RISING_REV
                Case "FFR"
                    sDescriptor = FLAG_FALLING_REV
                Case "FRC"
                    sDescriptor = FLAG_RISING_CONT
                Case "FFC"
                    sDescriptor = FLAG_FALLING_CONT
            End Select

            Return sDescriptor

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Lists the twenty codes ClassifyConsolidation can emit. Index i holds the code for
    ''' enuConsolidationType value i + 1.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()

        ' Overview:
        '     Returns array of pattern codes.

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim asCodes() As String

            ' An upper bound of 19 gives twenty slots.
            ReDim asCodes(19)

            asCodes(0) = "R"
            asCodes(1) = "RT"
            asCodes(2) = "RB"
            asCodes(3) = "TA"
            asCodes(4) = "TD"
            asCodes(5) = "TS"
            asCodes(6) = "WR"
            asCodes(7) = "WF"
            asCodes(8) = "WRC"
            asCodes(9) = "WFC"
            asCodes(10) = "BT"
            asCodes(11) = "BB"
            asCodes(12) = "BC"
            asCodes(13) = "BR"
            asCodes(14) = "FR"
            asCodes(15) = "FF"
            asCodes(16) = "FRR"
            asCodes(17) = "FFR"
            asCodes(18) = "FRC"
            asCodes(19) = "FFC"

            Return asCodes

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes keys built by MakePatternKey in AddPattern. Of the four parts ParseThePatternKey
    ''' returns, only the pattern code is kept, and FindAllPatterns uses it to fill sPatternCode.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        ' Overview:
        '     Returns the pattern code based on the pattern key.

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim sPatternCode As String
            Dim sSlopeCode As String
            Dim sTimeCode As String
            Dim sType As String

            ParseThePatternKey(sKey, sType, sPatternCode, sSlopeCode, sTimeCode)

            GetPatternCodeFromKey = sPatternCode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Plain accessor for mbSystemRun. Set it before calling FindPatterns, because the pass count
    ''' and the parameter overwriting are decided inside each call.
    ''' </summary>
    Public Overrides Property SystemRun() As Boolean
        Get
            Dim sOptimizeDetails As String = String.Empty

            Try
                SystemRun = mbSystemRun

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbSystemRun = value
        End Set
    End Property

    ''' <summary>
    ''' Scans records nStartRec to nEndRec and appends every consolidation found to atResults.
    ''' Because atResults is passed ByVal, the growth done through AddPattern's ReDim Preserve
    ''' reaches the caller only through the returned array.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase,
                                           ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult,
                                           ByVal nStartRec As Integer, ByVal nEndRec As Integer) As ZenveLor.CPatternBase.TypePatternResult()

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim oOTDP As ZenveLor.COTDPBase = oDP
            ' Length of the simple moving average that serves as the price trendline for the
            ' lead-in test.
            Dim nSMADays As Integer = 14

            ' --------------------------------------------------------------------------------
            ' Abort conditions
            ' --------------------------------------------------------------------------------

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            ' --------------------------------------------------------------------------------
            ' Prepare calculations
            ' --------------------------------------------------------------------------------

            Dim nNumDP As Integer = oDP.NumRec
            ' The arrays are fetched once and indexed by record number, from 0 to NumRec - 1.
            Dim adTime() As Date = oDP.ArrDate
            Dim afOpen() As Single = oDP.ArrOpen
            Dim afClose() As Single = oDP.ArrClose
            ' Filled by indSimpleMovAvg over all NumRec closes with nSMADays. It is indexed by
            ' record like the price arrays and read only at pattern start bars.
            Dim afTrendline() As Single

            ' Prepare the price trendline.
            oIndicatorLib.indSimpleMovAvg(0, nNumDP, afClose, nSMADays, afTrendline)

            ' --------------------------------------------------------------------------------
            ' Find patterns
            ' --------------------------------------------------------------------------------
            Dim nParamSet As Integer
            Dim fMinRange As Single
            Dim nSRXMin As Integer
            Dim nXSupport As Integer
            Dim fSupport As Single
            Dim nXResistance As Integer
            Dim fResistance As Single
            Dim nLastXGoodDP As Integer
            Dim fDelta As Single
            Dim ix As Integer
            Dim nLength As Integer
            Dim fSupportPosition As Single
            Dim fResistancePosition As Single
            Dim fLowerSlope As Single
            Dim fHigherSlope As Single
            Dim fStartHeight As Single
            Dim fEndHeight As Single
            Dim nNumPatterns As Integer
            ' Counting from the existing length makes AddPattern append after any results the
            ' caller passed in.
            If atResults IsNot Nothing Then nNumPatterns = atResults.Length

            ' Pass 0 uses a width of 3 ATR and a 10-bar minimum, and pass 1 a width of 4.5 ATR and
            ' a 60-bar minimum, both with a 250-bar maximum. Both passes append to the same
            ' results.
            For nParamSet = 0 To 1

                ' In a system run only the first parameter set is used.
                If mbSystemRun And nParamSet = 1 Then Exit For

                ' Adjust parameters for backwards compatibility.
                If Not mbSystemRun Then

                    If nParamSet = 0 Then
                        ' These writes persist in the shared parameter array. After a non-system
                        ' run it holds the pass-1 values 4.5, 60 and 250, and ValidParameters or a
                        ' later caller sees those.
                        mafParamValue(1) = 3
                        mafParamValue(2) = 10
                        mafParamValue(3) = 250
                    Else
                        mafParamValue(1) = 4.5
                        mafParamValue(2) = 60
                        mafParamValue(3) = 250
                    End If

                End If

                ' Focus on the formation stage of this pattern; even though we also have the breakout
                ' point, we don't ask for one.

                For ix = Math.Max(nStartRec, CInt(mafParamValue(2))) To Math.Min(nEndRec, nNumDP - 1)

                    ' Find the support and resistance lines.
                    nSRXMin = ix - CInt(mafParamValue(2))
                    ' ix starts at the larger of nStartRec and the minimum length, so nSRXMin = ix
                    ' - minimum is never negative, and ix stops at the last record. Support and
                    ' resistance come from the window nSRXMin to ix, e.g. 30 to 40 for ix 40 and a
                    ' minimum of 10.
                    FindSupportResistance(afOpen, afClose, nSRXMin, ix, nXSupport, fSupport, nXResistance, fResistance)

                    ' Within this range find the first point deviating from the average
                    ' more than the Range value.

                    fMinRange = oDP.ATR(ix) * mafParamValue(1)

                    ' The band qualifies when its height is under Band Width times the ATR at ix.
                    ' ATR 2 and width 3 give 6, so support 100 with resistance 104 (height 4)
                    ' qualifies, while 100 with 107 does not.
                    If Math.Abs(fSupport - fResistance) < fMinRange Then

                        ' Price deviates above the resistance line.
                        If afClose(ix) > fResistance Then

                            ' Back track in time and find the last position where either
                            ' an open or a close overlapped the range.
                            For nLastXGoodDP = nSRXMin To Math.Max(ix - CInt(mafParamValue(3)), 1) Step -1
                                ' The walk goes back from the window start, no further than
                                ' Maximum Length bars before ix and never below 1, so index
                                ' nLastXGoodDP - 1 stays valid. It stops at the first earlier bar
                                ' whose body reaches or crosses either bound, and the bar after
                                ' it, nLastXGoodDP, becomes the pattern start. If no bar
                                ' qualifies, nothing is recorded for this ix.
                                If Math.Max(afOpen(nLastXGoodDP - 1), afClose(nLastXGoodDP - 1)) >= fResistance Or _
                                        Math.Min(afOpen(nLastXGoodDP - 1), afClose(nLastXGoodDP - 1)) <= fSupport Then

                                    ' Upward breakout: the lead-in is the start close minus the
                                    ' moving average. Its sign becomes bContinuation, True when
                                    ' the start bar closed above the average, that is, on the
                                    ' breakout side.
                                    fDelta = afClose(nLastXGoodDP) - afTrendline(nLastXGoodDP)
                                    ' Example: a lead-in of 1 with an ATR of 2 at the start bar
                                    ' requires more than 2 away from the average. A close of 106
                                    ' against an average of 103 gives 3, which passes, with
                                    ' continuation True.
                                    If Math.Abs(fDelta) > mafParamValue(4) * oDP.ATR(nLastXGoodDP) Then

                                        ' Pattern found.
                                        CalculateMeasurements(oDP, afClose, afOpen, nLastXGoodDP, ix, nXSupport, fSupport, nXResistance, fResistance, _
                                                nLength, fSupportPosition, fResistancePosition, fLowerSlope, fHigherSlope, fStartHeight, fEndHeight)
                                        ' Dates rather than indices are stored; FindAllPatterns
                                        ' maps them back to records with FindRecordByDate.
                                        AddPattern(atResults, nNumPatterns, adTime(nLastXGoodDP), adTime(ix), enuSignalSign.enuLong, nLength, fSupportPosition, fResistancePosition, _
                                                fLowerSlope, fHigherSlope, fStartHeight, fEndHeight, (fDelta > 0))

                                    End If

                                    ' Leaving after the first bar that meets the overlap test
                                    ' gives at most one pattern per ix, whether or not the lead-in
                                    ' test passed.
                                    Exit For

                                End If

                            Next nLastXGoodDP

                            ' Price deviates below the support line.
                        ElseIf afClose(ix) < fSupport Then

                            ' Back track in time and find the last position where either
                            ' an open or a close overlapped the range.
                            For nLastXGoodDP = nSRXMin To Math.Max(ix - CInt(mafParamValue(3)), 1) Step -1
                                ' The downward breakout uses the same backward walk and overlap
                                ' test as the upward case.
                                If Math.Max(afOpen(nLastXGoodDP - 1), afClose(nLastXGoodDP - 1)) >= fResistance Or _
                                        Math.Min(afOpen(nLastXGoodDP - 1), afClose(nLastXGoodDP - 1)) <= fSupport Then

                                    ' The sign is flipped relative to the upward case, so
                                    ' continuation is True when the start close lies below the
                                    ' average, again on the breakout side.
                                    fDelta = afTrendline(nLastXGoodDP) - afClose(nLastXGoodDP)
                                    If mafParamValue(4) * oDP.ATR(nLastXGoodDP) < Math.Abs(fDelta) Then

                                        ' Pattern found.
                                        CalculateMeasurements(oDP, afClose, afOpen, nLastXGoodDP, ix, nXSupport, fSupport, nXResistance, fResistance, _
                                                nLength, fSupportPosition, fResistancePosition, fLowerSlope, fHigherSlope, fStartHeight, fEndHeight)
                                        ' Same measurements as the long case; only the direction
                                        ' passed to AddPattern differs.
                                        AddPattern(atResults, nNumPatterns, adTime(nLastXGoodDP), adTime(ix), enuSignalSign.enuShort, nLength, fSupportPosition, fResistancePosition, _
                                                fLowerSlope, fHigherSlope, fStartHeight, fEndHeight, (fDelta > 0))

                                    End If

                                    Exit For

                                End If

                            Next nLastXGoodDP

                        End If

                    End If

                Next ix

            Next nParamSet

            ' --------------------------------------------------------------------------------
            ' Finish
            ' --------------------------------------------------------------------------------
            If atResults Is Nothing Then
                ' Nothing is returned only if the caller passed Nothing and AddPattern never ran.
                ' Once AddPattern runs the array exists, even if FilterSubpattern rejected every
                ' pattern and left it empty.
                FindPatterns = Nothing
            Else
                ' Results from both passes, together with any that were passed in, go to
                ' EliminateMultiplePatterns at once.
                FindPatterns = EliminateMultiplePatterns(atResults)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs FindPatterns over every record, starting from no results, and converts each
    ''' TypePatternResult into TypePatternData with record indices, a term, and slope and time
    ''' codes.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As ZenveLor.CPatternBase.TypePatternData()

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim oOTDP As ZenveLor.COTDPBase = oDP
            Dim tDetectResults() As ZenveLor.CPatternBase.TypePatternResult
            Dim tPatterns() As ZenveLor.CPatternBase.TypePatternData
            Dim nPatternCount As Integer
            Dim nLength As Integer

            ' tDetectResults is still Nothing here, so only patterns found in this call are
            ' returned.
            tDetectResults = FindPatterns(oDP, oIndicatorLib, tDetectResults, 0, oDP.NumRec - 1)

            If tDetectResults Is Nothing Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            ' An empty result array gives an upper bound of -1 and an empty tPatterns, which
            ' PlotAllPatterns checks for.
            ReDim Preserve tPatterns(tDetectResults.Length - 1)

            For Each tResult As ZenveLor.CPatternBase.TypePatternResult In tDetectResults
                With tPatterns(nPatternCount)
                    .nType = enuPatternType.enuPatternFormed
                    ' Record indices are recovered from the stored dates, so the term below comes
                    ' from these indices rather than from measurement 0.
                    .nStartRec = oDP.FindRecordByDate(tResult.dStartDate)
                    .dStartDate = tResult.dStartDate
                    .nEndRec = oDP.FindRecordByDate(tResult.dEndDate)
                    .dEndDate = tResult.dEndDate
                    .nDirection = tResult.nDirection
                    ' Same thresholds as AddPattern: 16 records or fewer is short, 33 or more is
                    ' long, and 17 to 32 is medium.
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
                tPatterns(nPatternCount).sPatternCode = GetPatternCodeFromKey(tResult.sPatternKey)
                ' One slope digit each for the lower, higher and average slope. Example: slopes
                ' 0.003, -0.001 and 0.001 give "645", the same digits AddPattern puts into the
                ' key.
                tPatterns(nPatternCount).sSlopeCode = DiscretizeSlope(tResult.afMeasurements(3)) & DiscretizeSlope(tResult.afMeasurements(4)) & DiscretizeSlope(tResult.afMeasurements(5))
                ' Time code from the normalized support and resistance positions, each passed to
                ' DiscretizeLength with argument 1.
                tPatterns(nPatternCount).sTimeCode = DiscretizeLength(tResult.afMeasurements(1), 1) & DiscretizeLength(tResult.afMeasurements(2), 1)
                nPatternCount += 1
            Next tResult

            FindAllPatterns = tPatterns

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Re-detects every pattern through FindAllPatterns and draws each over its start-to-end
    ''' records.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        ' Overview:
        '     Plots all found patterns.

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim tResult As TypePatternResult
            Dim atPatterns() As ZenveLor.CPatternBase.TypePatternData
            Dim ix As Integer

            ' --------------------------------------------------------------------------------
            ' Abort conditions
            ' --------------------------------------------------------------------------------

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' Find the patterns.
            atPatterns = FindAllPatterns(oDP, oIndicatorLib)
            If atPatterns Is Nothing OrElse atPatterns.Length = 0 Then Exit Sub

            For ix = 0 To atPatterns.Length - 1
                With atPatterns(ix)
                    ' Only the direction is copied into the fresh result, and it is the only field
                    ' PlotSpecificPattern reads from tResult.
                    tResult = New TypePatternResult
                    tResult.nDirection = .nDirection
                    PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, .nStartRec, .nEndRec)
                    tResult = Nothing
                End With
            Next ix

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws both fitted bounds across nStartRec to nEndRec in the bullish or bearish style. In the
    ''' trend-line style it then draws a vertical segment at the anchor bar, from the anchor price
    ''' to the band's starting midpoint, and a horizontal segment at that midpoint from the anchor
    ''' bar to nStartRec.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, _
            ByVal tResult As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        ' Overview:
        '     Draws the indicated pattern.
        ' Inputs:
        '     oDP                 -   data
        '     tResult             -   pattern information
        '     nStartRec, nEndRec  -   inclusive range of records examined

        Dim sOptimizeDetails As String = String.Empty

        Try
            Dim nXSup As Integer
            Dim fSupport As Single
            Dim nXRes As Integer
            Dim fResistance As Single
            Dim afClose() As Single
            Dim afOpen() As Single
            Dim fLowerStart As Single
            Dim fLowerEnd As Single
            Dim fHigherStart As Single
            Dim fHigherEnd As Single
            Dim nXTrendlinePoint As Integer
            Dim fTrendlinePoint As Single
            Dim afTrendline() As Single
            ' Same 14-bar length as nSMADays in FindPatterns, so the continuation test below uses
            ' the same sign test that detection used.
            Dim nTrendlineLength As Integer = 14
            Const nPolylinePoints As Integer = 2
            ' Two-point buffers reused for every line; each PlotPricePolyLine call receives them
            ' with nPolylinePoints = 2.
            Dim anXPoint(1) As Integer
            Dim afYPoint(1) As Single
            Dim nLineIndex As Integer
            Dim fLowerSlope As Single
            Dim fLowerOffset As Single
            Dim fHigherSlope As Single
            Dim fHigherOffset As Single

            ' --------------------------------------------------------------------------------
            ' Abort conditions
            ' --------------------------------------------------------------------------------

            ' If the data is empty, there's nothing to do.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' --------------------------------------------------------------------------------
            ' Prepare calculations
            ' --------------------------------------------------------------------------------

            ' Get the DP arrays only once.
            afOpen = oDP.ArrOpen
            afClose = oDP.ArrClose

            ' Pick the line index to specify the direction, i.e., bullish or bearish patterns.
            nLineIndex = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)

            ' --------------------------------------------------------------------------------
            ' Plot patterns
            ' --------------------------------------------------------------------------------

            ' Find support and resistance.
            FindSupportResistance(afOpen, afClose, nStartRec, nEndRec, nXSup, fSupport, nXRes, fResistance)

            ' Fit the trendlines.
            FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXSup, fSupport, oDP.TickSize, True, fLowerSlope, fLowerOffset, fLowerStart, fLowerEnd)
            ' The lower fit takes the support point and True, the upper fit the resistance point
            ' and False. fLowerStart/fLowerEnd and fHigherStart/fHigherEnd are the line values
            ' drawn at nStartRec and nEndRec.
            FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXRes, fResistance, oDP.TickSize, False, fHigherSlope, fHigherOffset, fHigherStart, fHigherEnd)

            ' Comply with the book's example, who uses a trend line as the price gauge.
            oIndicatorLib.indSimpleMovAvg(0, oDP.NumRec, afClose, nTrendlineLength, afTrendline)

            ' Find the breakout point or anchor.
            If tResult.nDirection = enuSignalSign.enuLong Then
                ' Long patterns pass True with continuation set when the start close is above the
                ' average; short patterns pass False with continuation set when it is below.
                FindAnchor(oDP, afOpen, afClose, nStartRec, nEndRec, True, nXTrendlinePoint, fTrendlinePoint, afClose(nStartRec) > afTrendline(nStartRec))
            Else
                FindAnchor(oDP, afOpen, afClose, nStartRec, nEndRec, False, nXTrendlinePoint, fTrendlinePoint, afClose(nStartRec) < afTrendline(nStartRec))
            End If

            ' Draw the support line.
            anXPoint(0) = nStartRec
            anXPoint(1) = nEndRec
            afYPoint(0) = fLowerStart
            afYPoint(1) = fLowerEnd
            oPlot.PlotPricePolyLine(anXPoint, afYPoint, nPolylinePoints, manLineColor(nLineIndex), manLineStyle(nLineIndex), manLineWidth(nLineIndex))

            ' Draw the resistance line.
            afYPoint(0) = fHigherStart
            afYPoint(1) = fHigherEnd
            oPlot.PlotPricePolyLine(anXPoint, afYPoint, nPolylinePoints, manLineColor(nLineIndex), manLineStyle(nLineIndex), manLineWidth(nLineIndex))

            ' Draw the anchor price.
            anXPoint(0) = nXTrendlinePoint
            anXPoint(1) = nXTrendlinePoint
            afYPoint(0) = fTrendlinePoint
            ' Example: a lower start of 100 and an upper start of 104 end the vertical segment at
            ' the midpoint, 102.
            afYPoint(1) = (fHigherStart + fLowerStart) / 2
            oPlot.PlotPricePolyLine(anXPoint, afYPoint, nPolylinePoints, manLineColor(2), manLineStyle(2), manLineWidth(2))

            ' Draw the connecting line.
            anXPoint(1) = nStartRec
            ' anXPoint(0) still holds the anchor bar and afYPoint(1) the midpoint, so this draws a
            ' horizontal line at the midpoint from the anchor bar to nStartRec.
            afYPoint(0) = (fHigherStart + fLowerStart) / 2
            oPlot.PlotPricePolyLine(anXPoint, afYPoint, nPolylinePoints, manLineColor(2), manLineStyle(2), manLineWidth(2))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Derives the values AddPattern stores and classifies. It works from the range nStartRec to
    ''' nEndRec and the support and resistance points found over the detection window.
    ''' </summary>
    Private Sub CalculateMeasurements(oDP As ZenveLor.CNSDPBase, afClose() As Single, afOpen() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                            ByVal nXSupport As Integer, ByVal fSupport As Single, ByVal nXResistance As Integer, ByVal fResistance As Single, ByRef nLength As Integer,
                            ByRef fSupportPosition As Single, ByRef fResistancePosition As Single, ByRef fLowerSlope As Single, ByRef fHigherSlope As Single,
                            ByRef fStartHeight As Single, ByRef fEndHeight As Single)

        ' Overview:
        '     Calculates the pattern measurements.
        ' Inputs:
        '     nStartRec, nEndRec          - pattern range
        '     nXSupport                   - time at which the support line is crossed the second time
        '     fSupport                    - support value at nXSupport
        '     nXResistance                - time at which the resistance line is crossed the second time
        '     fResistance                 - resistance value at nXResistance
        ' Outputs:
        '     nLength                     - length of the pattern in days
        '     fSupportPosition            - lower trendline time, normalized by nLength
        '     fResistancePosition         - higher trendline time, normalized by nLength
        '     fLowerSlope                 - slope of the lower trendline
        '     fHigherSlope                - slope of the higher trendline
        '     fStartHeight                - pattern height at the start, measured in A/TR
        '     fEndHeight                  - pattern height at the end, measured in A/TR

        Dim fLowerStart As Single
        Dim fLowerEnd As Single
        Dim fHigherStart As Single
        Dim fHigherEnd As Single

        ' In FindPatterns the start lies at or before ix minus the minimum length, so nLength is
        ' at least that minimum.
        nLength = nEndRec - nStartRec
        ' Example: start 50, end 90 and support at 70 give 20 / 40 = 0.5.
        fSupportPosition = (nXSupport - nStartRec) / nLength
        fResistancePosition = (nXResistance - nStartRec) / nLength
        ' Only FitTrendline's return value, the slope, and its start and end outputs are used; its
        ' slope and offset outputs are omitted.
        fLowerSlope = FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXSupport, fSupport, oDP.TickSize, True, , , fLowerStart, fLowerEnd)
        fHigherSlope = FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXResistance, fResistance, oDP.TickSize, False, , , fHigherStart, fHigherEnd)
        ' The heights are the band width at each end in ATR units: upper 104 and lower 100 with an
        ' ATR of 2 give 2. ClassifyConsolidation compares them to tell narrowing wedges from other
        ' shapes.
        fStartHeight = Math.Abs((fHigherStart - fLowerStart) / oDP.ATR(nStartRec))
        fEndHeight = Math.Abs((fHigherEnd - fLowerEnd) / oDP.ATR(nEndRec))

    End Sub

    ''' <summary>
    ''' The thresholds n × 0.002 − 0.01 for n = 1 to 9 run from −0.008 to 0.008, and the result is
    ''' how many of them the slope reaches. Below −0.008 gives 0, from 0 up to just under 0.002
    ''' gives 5, and 0.008 or more gives 9. Example: 0.003 first falls below a threshold at n = 7
    ''' (0.004) and returns 6.
    ''' </summary>
    Private Function DiscretizeSlope(fSlope As Single) As Integer

        ' Overview:
        '     Maps the slope to a digit from 0 to 9, in steps of 0.002.
        ' Returns:
        '     A digit corresponding to the slope.

        Dim nSlope As Integer

        For nSlope = 1 To 9
            If fSlope < nSlope * 0.002 - 0.01 Then
                Return nSlope - 1
            End If
        Next nSlope

        Return 9

    End Function

    ''' <summary>
    ''' Long continuation and short reversal set bSearch and read integer array 1 of the medium-term
    ''' pivot-point calculation; the other two cases read array 0. bSearch also decides the anchor
    ''' price: the lower of open and close when set, the higher otherwise.
    ''' </summary>
    Private Sub FindAnchor(oDP As ZenveLor.CNSDPBase, afOpen() As Single, afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer,
                        ByVal bLong As Boolean, ByRef nAnchor As Integer, ByRef fAnchor As Single, ByVal bContinuation As Boolean)

        ' Overview:
        '     Finds the anchor before the pattern start from the start and end flags of the data calculation,
        '     and its price: the lower or the higher of open and close, depending on the search direction.

        Dim afCalculationScale(0) As Single
        Dim anData() As Integer
        Dim ix As Integer
        Dim bSearch As Boolean

        afCalculationScale(0) = 0
        With oDP
            With DirectCast(oDP, ZenveLor.COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermMedium, afCalculationScale)
                bSearch = (bLong And bContinuation) Or (Not bLong And Not bContinuation)
                anData = .ArrayIntegerData(IIf(bSearch, 1, 0))
            End With
        End With

        ' Look for a start or end flag in the range.
        fAnchor = 0
        ' Scanning down from nEndRec, the first entry holding a record index below nStartRec and
        ' above 0 becomes the anchor, so later bars in the range take precedence.
        For ix = nEndRec To nStartRec Step -1
            If anData(ix) < nStartRec And anData(ix) > 0 Then
                nAnchor = anData(ix)
                Exit For
            End If
        Next ix

        ' If no entry qualifies, nAnchor keeps the value the caller passed. From
        ' PlotSpecificPattern that is a freshly declared 0, so record 0's open and close are used.
        If bSearch Then
            fAnchor = Math.Min(afOpen(nAnchor), afClose(nAnchor))
        Else
            fAnchor = Math.Max(afOpen(nAnchor), afClose(nAnchor))
        End If

    End Sub

    ''' <summary>
    ''' Appends one result at index nNumPatterns and fills its dates, direction, measurements, term,
    ''' description and key. The result is kept only if FilterSubpattern accepts its description.
    ''' </summary>
    Private Sub AddPattern(ByRef atResults() As ZenveLor.CPatternBase.TypePatternResult, ByRef nNumPatterns As Integer,
            ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nDirection As enuSignalSign,
            ByVal nLength As Integer, ByVal fSupportPosition As Single, ByVal fResistancePosition As Single,
            ByVal fLowerSlope As Single, ByVal fHigherSlope As Single, ByVal fStartHeight As Single, ByVal fEndHeight As Single,
            ByVal bContinuation As Boolean)

        ' Overview:
        '     Adds a pattern to the list of found patterns. Also generates the pattern's name.

        Dim nTerm As enuTerm
        Dim sConsolidationKey As String
        Dim sDescription As String
        Dim sPatternKey As String
        Dim fAverageSlope As Single

        ' Grows the array by one slot; when atResults is Nothing this creates a one-element array.
        ReDim Preserve atResults(nNumPatterns)
        ' The upper bound is NumMeasurements; indices 0 to 5 are filled below.
        ReDim atResults(nNumPatterns).afMeasurements(NumMeasurements)

        atResults(nNumPatterns).sPatternName = msName
        atResults(nNumPatterns).dStartDate = dStartDate
        atResults(nNumPatterns).dEndDate = dEndDate
        ' The formation date is the breakout bar, the same as the end date.
        atResults(nNumPatterns).dFormDate = dEndDate

        Dim bLong As Boolean = (nDirection = enuSignalSign.enuLong)
        If bLong Then
            atResults(nNumPatterns).nDirection = enuSignalSign.enuLong
        Else
            atResults(nNumPatterns).nDirection = enuSignalSign.enuShort
        End If

        atResults(nNumPatterns).nType = enuPatternType.enuPatternFormed

        atResults(nNumPatterns).afMeasurements(0) = nLength
        atResults(nNumPatterns).afMeasurements(1) = fSupportPosition
        atResults(nNumPatterns).afMeasurements(2) = fResistancePosition
        atResults(nNumPatterns).afMeasurements(3) = fLowerSlope
        atResults(nNumPatterns).afMeasurements(4) = fHigherSlope
        ' Example: a lower slope of 0.002 and a higher slope of −0.004 give an average of −0.001.
        fAverageSlope = (fLowerSlope + fHigherSlope) / 2
        atResults(nNumPatterns).afMeasurements(5) = fAverageSlope

        ' Determine key parameters.
        Select Case True
            ' Term from the length in records: 16 or fewer is short, 33 or more is long, and 17 to
            ' 32 is medium. FindAllPatterns repeats these thresholds.
            Case nLength <= 16
                nTerm = enuTerm.enuTermShort
            Case nLength >= 33
                nTerm = enuTerm.enuTermLong
            Case Else
                nTerm = enuTerm.enuTermMedium
        End Select
        atResults(nNumPatterns).nTerm = nTerm

        ' Classify the consolidation type.
        sConsolidationKey = ClassifyConsolidation(bLong, bContinuation, fLowerSlope, fHigherSlope, fStartHeight, fEndHeight, sDescription)
        ' bContinuation arrives from FindPatterns as the sign of the lead-in. The heights are used
        ' only for this classification and are not stored.
        atResults(nNumPatterns).sDescription = sDescription

        ' Build corresponding pattern key.
        sPatternKey = MakePatternKey(nTerm, sConsolidationKey, DiscretizeSlope(fLowerSlope) & DiscretizeSlope(fHigherSlope) & DiscretizeSlope(fAverageSlope), DiscretizeLength(fSupportPosition, 1) & DiscretizeLength(fResistancePosition, 1))
        ' The key combines the term, the consolidation code from ClassifyConsolidation, three
        ' slope digits and two time digits; GetPatternCodeFromKey later extracts the code part.
        atResults(nNumPatterns).sPatternKey = sPatternKey

        atResults(nNumPatterns).bCPRM3 = True

        ' Some subpatterns are not searched for.
        If FilterSubpattern(sDescription) Then
            nNumPatterns += 1
        Else
            ' A rejected result is cut off again and nNumPatterns stays unchanged, so the next
            ' call reuses the slot. With nNumPatterns at 0 this leaves an empty but non-Nothing
            ' array.
            ReDim Preserve atResults(nNumPatterns - 1)
        End If

    End Sub

    ''' <summary>
    ''' With parameter 0 set to All (0), every description is accepted. Any other value accepts only
    ''' its own description, e.g. 4 keeps only "Triangle, Ascending", and a value outside 1 to 20
    ''' rejects everything.
    ''' </summary>
    Private Function FilterSubpattern(ByVal sDescription As String) As Boolean

        ' Overview:
        '     Indicates whether the supplied pattern should be found, depending on the P1 setting.

        If mafParamValue(0) = 0 Then Return True

        ' CInt rounds the Single parameter to the nearest whole number, so 4.4 still selects
        ' TriangleAscending.
        Select Case CInt(mafParamValue(0))

            Case enuConsolidationType.Rectangle
                Return (sDescription = RECTANGLE)
            Case enuConsolidationType.RectangleBottom
                Return (sDescription = RECTANGLE_BOTTOM)
            Case enuConsolidationType.RectangleTop
                Return (sDescription = RECTANGLE_TOP)
            Case enuConsolidationType.TriangleAscending
                Return (sDescription = TRIANGLE_ASCENDING)
            Case enuConsolidationType.TriangleDescending
                Return (sDescription = TRIANGLE_DESCENDING)
            Case enuConsolidationType.TriangleSymmetrical
                Return (sDescription = TRIANGLE_SYMMETRICAL)
            Case enuConsolidationType.WedgeRising
                Return (sDescription = WEDGE_RISING)
            Case enuConsolidationType.WedgeFalling
                Return (sDescription = WEDGE_FALLING)
            Case enuConsolidationType.WedgeRisingContinuation
                Return (sDescription = WEDGE_RISING_CONT)
            Case enuConsolidationType.WedgeFallingContinuation
                Return (sDescription = WEDGE_FALLING_CONT)
            Case enuConsolidationType.BroadeningTop
                Return (sDescription = BROADENING_TOP)
            Case enuConsolidationType.BroadeningBottom
                Return (sDescription = BROADENING_BOTTOM)
            Case enuConsolidationType.BroadeningContinutation
                Return (sDescription = BROADENING_CONT)
            Case enuConsolidationType.BroadeningReversal
                Return (sDescription = BROADENING_REV)
            Case enuConsolidationType.FlagRising
                Return (sDescription = FLAG_RISING)
            Case enuConsolidationType.FlagFalling
                Return (sDescription = FLAG_FALLING)
            Case enuConsolidationType.FlagRisingReversal
                Return (sDescription = FLAG_RISING_REV)
            Case enuConsolidationType.FlagFallingReversal
                Return (sDescription = FLAG_FALLING_REV)
            Case enuConsolidationType.FlagRisingContinuation
                Return (sDescription = FLAG_RISING_CONT)
            Case enuConsolidationType.FlagFallingContinuation
                Return (sDescription = FLAG_FALLING_CONT)

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>
    ''' The tests run in a fixed order and the first match wins: rectangle, descending triangle,
    ''' ascending triangle, symmetrical triangle, parallel flag, wedge, and otherwise broadening.
    ''' Direction and continuation only refine the name within a shape.
    ''' </summary>
    Private Function ClassifyConsolidation(ByVal bLong As Boolean, ByVal bContinuation As Boolean, ByVal fLowerSlope As Single, ByVal fHigherSlope As Single,
                        ByVal fStartHeight As Single, ByVal fEndHeight As Single,
                        ByRef sDescription As String) As String

        ' Overview:
        '     Generates a consolidation key from the given parameters.
        ' Returns:
        '     The pattern key.
        ' Outputs:
        '     sDescription    -   pattern description

        Const PARALLEL_SMALL As Single = 0.0002
        Const PARALLELISM_THRESHOLD As Single = 0.6

        ' The bounds count as parallel when the slope difference is under 60 % of the larger
        ' slope: 0.002 and 0.003 give 0.001 / 0.003 ≈ 0.33. With two falling slopes the larger is
        ' the one nearer zero, so −0.003 and −0.002 give 0.5. A larger slope of 0 gives an
        ' infinite or NaN ratio and False.
        Dim bParallel As Boolean = Math.Abs((fHigherSlope - fLowerSlope) / Math.Max(fLowerSlope, fHigherSlope)) < PARALLELISM_THRESHOLD
        Dim sPatternKey As String = ""

        ' Both slopes nearly flat, with an absolute sum under 0.0002, make a rectangle. A reversal
        ' is named Bottom for long and Top for short, e.g. key "RB".
        If Math.Abs(fLowerSlope) + Math.Abs(fHigherSlope) < PARALLEL_SMALL Then
            ' Rectangle.
            sDescription = RECTANGLE
            sPatternKey = "R"
            If Not bContinuation Then
                sDescription = IIf(bLong, RECTANGLE_BOTTOM, RECTANGLE_TOP)
                sPatternKey = sPatternKey & CStr(IIf(bLong, "B", "T"))
            End If
        ElseIf Math.Abs(fLowerSlope) < 0.0001F And fHigherSlope < 0 Then
            ' Descending Triangle.
            sDescription = TRIANGLE_DESCENDING
            ' A flat lower bound, under 0.0001 in absolute value, with a falling upper bound. The
            ' triangle tests ignore direction and continuation.
            sPatternKey = "TD"
        ElseIf Math.Abs(fHigherSlope) < 0.0001F And fLowerSlope > 0 Then
            ' Ascending Triangle.
            sDescription = TRIANGLE_ASCENDING
            sPatternKey = "TA"
        ElseIf fHigherSlope < 0 And fLowerSlope > 0 Then
            ' Symmetric Triangle.
            sDescription = TRIANGLE_SYMMETRICAL
            ' Upper bound falling and lower bound rising, so the bounds converge; reached only
            ' when neither slope was flat enough for the tests above.
            sPatternKey = "TS"
        ElseIf bParallel Then
            ' The bounds are parallel.
            If fHigherSlope < 0 Then
                ' Falling Flag.
                If bContinuation Then
                    ' Falling flags: continuation gives "FF" for long and "FFC" for short, and any
                    ' reversal gives "FFR".
                    If bLong Then
                        sDescription = FLAG_FALLING
                        sPatternKey = "FF"
                    Else
                        sDescription = FLAG_FALLING_CONT
                        sPatternKey = "FFC"
                    End If
                Else
                    sDescription = FLAG_FALLING_REV
                    sPatternKey = "FFR"
                End If
            Else
                ' Rising Flag.
                If bContinuation Then
                    ' Rising flags, with an upper slope of zero or above: continuation gives "FRC"
                    ' for long and "FR" for short, and any reversal gives "FRR".
                    If bLong Then
                        sDescription = FLAG_RISING_CONT
                        sPatternKey = "FRC"
                    Else
                        sDescription = FLAG_RISING
                        sPatternKey = "FR"
                    End If
                Else
                    sDescription = FLAG_RISING_REV
                    sPatternKey = "FRR"
                End If
            End If
        ElseIf fStartHeight > fEndHeight And fHigherSlope * fLowerSlope > 0 Then
            ' Wedge: slopes in the same direction, decreasing height.
            If fHigherSlope > 0 Then
                ' Rising wedge.
                If bContinuation Then
                    ' Reached only when the bounds are not parallel, slope the same way and narrow
                    ' from start to end. Example: lower 0.004 and higher 0.001 give a ratio of
                    ' 0.75, not parallel; with heights 3 then 2 this is a rising wedge, "WRC" on
                    ' continuation.
                    sDescription = WEDGE_RISING_CONT
                    sPatternKey = "WRC"
                Else
                    sDescription = WEDGE_RISING
                    sPatternKey = "WR"
                End If
            Else
                ' Falling wedge.
                If bContinuation Then
                    sDescription = WEDGE_FALLING_CONT
                    sPatternKey = "WFC"
                Else
                    sDescription = WEDGE_FALLING
                    sPatternKey = "WF"
                End If
            End If
        Else
            ' Angles are different and/or the trend line is increasing to the end.
            If bContinuation Then
                ' Everything else is broadening: continuation gives "BC", and a reversal with
                ' same-sign or zero slopes gives "BR". Opposite signs, which here can only mean a
                ' rising upper and a falling lower bound, give "BB" for long and "BT" for short.
                sDescription = BROADENING_CONT
                sPatternKey = "BC"
            ElseIf fHigherSlope * fLowerSlope >= 0 Then
                sDescription = BROADENING_REV
                sPatternKey = "BR"
            ElseIf bLong Then
                sDescription = BROADENING_BOTTOM
                sPatternKey = "BB"
            Else
                sDescription = BROADENING_TOP
                sPatternKey = "BT"
            End If
        End If
        ClassifyConsolidation = sPatternKey

    End Function

    ''' <summary>
    ''' Indices outside the five parameters return False instead of raising.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sOptimizeDetails As String = String.Empty

            Try
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                    Exit Property
                End If

                ParameterEditable = mabParmIsEditable(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for any input; none of the arguments are read.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sOptimizeDetails As String = String.Empty

        Try
            CalculateSystemMeasurements = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Always True, consistent with the term AddPattern assigns to every result.
    ''' </summary>
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Dim sOptimizeDetails As String = String.Empty

            Try
                UsesTerm = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOptimizeDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOptimizeDetails, False)
            End Try
        End Get
    End Property

End Class
