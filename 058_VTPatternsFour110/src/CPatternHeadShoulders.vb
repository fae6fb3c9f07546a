' Detects head-and-shoulders formations in a price series and draws them on a chart. FindPatterns
' reads the parameters, prepares indicator arrays through CInitPat and runs CalculateHNS once for
' each enabled pivot sensitivity, appending to one shared result array through AddPattern.
' FindAllPatterns runs FindPatterns over the whole series and converts the results into pattern
' data. PlotAllPatterns then rebuilds a key for each record and hands it to PlotSpecificPattern,
' which replays the pivot calculation to redraw the lines. Each public override wraps its body in
' a Try whose filter collects native exception details into sEM before LogError records them.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' A single pattern family whose only code is "HS"; the long, short, term and key handling comes
''' from CPatternBase.
''' </summary>
Public Class CPatternHeadShoulders
    Inherits CPatternBase

    ''' <summary>
    ''' Registers the name, plot slots, parameters, enum choices and measurements; later code reads
    ''' parameters only by position, so the array order here fixes what ParameterValue(n) means.
    ''' </summary>
    Public Sub New()
        ' The short name and description passed here become the pattern's registered identity;
        ' AddPattern later copies msName into each result.
        InitializeDescription("Head and Shoulders", "HNS", "Head and shoulders tops and inverse bottoms from pivot highs and lows, with vertical, equal-height and equal-proportion variants, confirmed across the neckline.")
        ' Three plot slots; PlotSpecificPattern draws long patterns with slot 1, short patterns
        ' with slot 2, and the extended neckline with slot 0.
        InitializeDisplaySettings(3, New String() {"Pattern", "Bullish Neckline", "Bearish Neckline"})
        ' Seven parameters with defaults Variances 7, Head Ratio 25, Maximum Neckline Slope 2,
        ' Anchor 3, Pivot Width 3, Width 14 and Neckline Confirmation 1, read as indices 0 through
        ' 6.
        InitializeParameters(7, New String() {"Variances", "Head Ratio", "Maximum Neckline Slope", "Anchor", "Pivot Width", "Width", "Neckline Confirmation"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean}, _
                             New Single() {7, 25, 2, 3, 3, 14, 1})
        ' Holds one flag per parameter; ParameterEditable uses only its length.
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True}
        ' Enum values 1 to 7 act as a bit sum of Vertical (1), Equal Height (2) and Equal
        ' Proportion (4), so 7 means all three; FindPatterns decodes them with a Select.
        InitializeParameterEnum(0, New Integer() {1, 2, 3, 4, 5, 6, 7}, New String() {"Vertical", "Equal Height", "Vertical and Equal Height", "Equal Proportion", "Vertical and Equal Proportion", "Equal Height and Equal Proportion", "All"})
        ' Two measurement slots; AddPattern fills slot 0 with the pivot sensitivity and slot 1
        ' with a bar distance.
        InitializeSystemMeasurements(2, New String() {"Pivot Sense", "Length"})
        ' Sets five default strength levels at thresholds 0, 2, 4, 6 and 8.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        ' Marks the pattern with CPRM3; AddPattern also sets bCPRM3 on each result it creates.
        CPRM3 = True
    End Sub

    ''' <summary>
    ''' Description text returned for the "HS" code and stored in each result's sDescription.
    ''' </summary>
    Const HEAD_SHOULDERS As String = "Head and Shoulders"

    'Reliability Parameters
    Private mabParmIsEditable() As Boolean
#If SILVERLIGHT = 0 Then
    ''' <summary>
    ''' Always reports the parameters as valid; the Silverlight build uses a signature without the
    ''' error description argument.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
#Else
    Public Overrides Function ValidParameters() As Boolean
#End If

        Const sPROCEDURE As String = "ValidParameters"
        Dim sEM As String = String.Empty
        Try

            'By default - assume that all parameters are OK.
            'The only reason we need this function is to capture
            ' invalid parmval- pairs that would genereate error if left unchecked.
            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try
    End Function
    ''' <summary>
    ''' Maps the single code "HS" to its description; any other code leaves the return value as
    ''' Nothing.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(sCode As String) As String
        Const sPROCEDURE As String = "PatternDescriptionFromCode"
        Dim sEM As String = String.Empty
        Try

            Select Case sCode
                Case "HS"
                    PatternDescriptionFromCode = HEAD_SHOULDERS
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-element array because this class produces only the "HS" code.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Const sPROCEDURE As String = "GetAllPatternCodes()"
        Dim sEM As String = String.Empty
        Try

            Dim asCodes(0) As String
            asCodes(0) = "HS"
            GetAllPatternCodes = asCodes

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try
    End Function
    '*****************************************************************
    '! Description : Given PatternKey as a STRING - return the Pattern Code
    '   (has MeasurementCode embeded in it)
    '     Independent (ONLY) of the TERM
    '----------------------------------------------------------------
    Public Overrides Function GetPatternCodeFromKey(sKey As String) As String
        ' Splits a key built by MakePatternKey into term, code, slope and time parts and keeps
        ' only the code; for keys made in AddPattern, the slope part is the pivot sensitivity and
        ' the time part is the bar distance divided by five.
        Const sPROCEDURE As String = "GetPatternCodeFromKey"
        Dim sEM As String = String.Empty

        Try

            Dim sCode As String
            Dim sSlopeCode As String
            Dim sTimeCode As String
            Dim sTerm As String

            ParseThePatternKey(sKey, sTerm, sCode, sSlopeCode, sTimeCode)

            GetPatternCodeFromKey = sCode


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try

    End Function
    '***************************************************************************
    '! Description: If the System object (Custom built and Dynamic) can be
    '               run separately (Self-Trading or #TDIF) the TRUE is returned otherwise
    '               it is FALSE. Almost every System - that takes MULTI-symbol at the same TIME
    '               are not SystemRun although they could be provided they can work
    '               on a complete PORTFOLIO in a separate SUB
    Private mbSystemRun As Boolean
    ''' <summary>
    ''' Exposes mbSystemRun, which stays False until a caller sets it through the setter.
    ''' </summary>
    Public Overrides Property SystemRun() As Boolean
        Get
            Const sPROCEDURE As String = "SystemRun()"
            Dim sEM As String = String.Empty
            Try

                SystemRun = mbSystemRun

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
            End Try
        End Get
        Set(Value As Boolean)
            mbSystemRun = Value
        End Set
    End Property

    '*****************************************************************
    Public Overrides Function FindPatterns(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase, atResults() As TypePatternResult, nStartRec As Integer, nEndRec As Integer) As TypePatternResult()

        ' Scans records nStartRec to nEndRec for formations and returns the results after
        ' EliminateMultiplePatterns; if the setup fails or nothing is found, it returns Nothing.
        ' atResults is grown in place by CalculateHNS, so a non-empty array passed in keeps its
        ' entries.
        Const sPROCEDURE As String = "FindPatterns"
        Dim sEM As String = String.Empty

        Try


            Dim bDoVerticalVariances As Boolean
            Dim bDoEqualHeightVariance As Boolean
            Dim bDoEqualProportionVariance As Boolean

            bDoVerticalVariances = False
            bDoEqualHeightVariance = False
            bDoEqualProportionVariance = False

            Dim bReverseSignal As Boolean
            ' Parameter positions follow the constructor: 0 is variances, 5 is width, 3 is anchor,
            ' 1 is head ratio, 2 is maximum slope and 4 is pivot width.
            Dim nHeadShouldersVariances As Integer = ParameterValue(0)
            Dim nWidth As Integer = ParameterValue(5)
            Dim fAnchor As Single = ParameterValue(3)
            Dim fHeadRatio As Single = ParameterValue(1)
            Dim fMaxSlope As Single = ParameterValue(2)
            Dim nPivotWidth As Integer = ParameterValue(4)

            ' Parameter 6 switches on the neckline-crossing test inside CalculateHNS; any nonzero
            ' value enables it.
            bReverseSignal = (ParameterValue(6) <> 0)

            'Variances: 1 = Vertical, 2 = Equal Height, 4 = Equal Proportion (combined by sum)
            Select Case nHeadShouldersVariances
                ' Decodes the bit-sum enum; for example, 5 enables vertical and equal proportion,
                ' and a value outside 1 to 7 enables nothing, so no search runs.
                Case 1
                    bDoVerticalVariances = True
                Case 2
                    bDoEqualHeightVariance = True
                Case 3
                    bDoVerticalVariances = True
                    bDoEqualHeightVariance = True
                Case 4
                    bDoEqualProportionVariance = True
                Case 5
                    bDoVerticalVariances = True
                    bDoEqualProportionVariance = True
                Case 6
                    bDoEqualHeightVariance = True
                    bDoEqualProportionVariance = True
                Case 7
                    bDoVerticalVariances = True
                    bDoEqualHeightVariance = True
                    bDoEqualProportionVariance = True
            End Select

            Dim nNumRecs As Integer
            Dim nStartCalcRec As Integer
            Dim nNumPatterns As Integer
            nNumPatterns = 0

            ' Calculation starts nWidth bars after nStartRec so that the earliest pivots have
            ' history behind them; with the default width 14 and a start of 0, scanning begins at
            ' record 14, and a range too short to reach past that returns Nothing.
            nNumRecs = nEndRec - nStartRec + 1

            'Key change - May 25, 2010
            ' We must 'skip' ('rewind') further in time for finding Patterns
            '  if we want confirmation price to be correct to 
            '  plot the 3-Price points and the Confirmation Price line
            nStartCalcRec = nStartRec + nWidth

            'Need to be able to confirm pattern
            If nStartCalcRec >= nEndRec Then Return Nothing

            Dim adHigh() As Single
            Dim adLow() As Single
            Dim adClose() As Single
            Dim adDate() As Date
            Dim adAvgTypical() As Single
            Dim adTypicalPrice() As Single
            Dim adATR() As Single
            adHigh = oDP.ArrHigh
            adLow = oDP.ArrLow
            adClose = oDP.ArrClose
            adDate = oDP.ArrDate

            ' Fills adAvgTypical, adATR and adTypicalPrice, which CalculateHNS needs for ATR
            ' scaling and pivot detection; a failure here ends the search.
            If Not CInitPat.bInitIndicators(adHigh, adLow, adClose, adAvgTypical, adATR, adTypicalPrice, nStartRec, nNumRecs, nStartCalcRec, nWidth, oIndicatorLib) Then Return Nothing

            ' Each variance is searched at two pivot sensitivities, 1.0 and 1.5 here, then 2.0 and
            ' 2.5, then 3.0 and 3.5. The sensitivity is also stored in each result as its slope
            ' code. The head ratio is divided by 50, so the default 25 requires the head to stand
            ' 0.5 ATR beyond both shoulders.
            If bDoVerticalVariances Then
                ' Every call shares atResults and the nNumPatterns counter, so later calls append
                ' after the results of earlier ones.
                CalculateHNS(adHigh, adLow, adClose, adATR, adTypicalPrice, adDate, atResults, fAnchor, 1.0!, fHeadRatio / 50, fMaxSlope, nPivotWidth, nStartCalcRec, nEndRec, bReverseSignal, nNumPatterns)
                CalculateHNS(adHigh, adLow, adClose, adATR, adTypicalPrice, adDate, atResults, fAnchor, 1.5!, fHeadRatio / 50, fMaxSlope, nPivotWidth, nStartCalcRec, nEndRec, bReverseSignal, nNumPatterns)
            End If
            ' Runs the equal-height pair of sensitivities, 2.0 and 2.5.
            If bDoEqualHeightVariance Then
                CalculateHNS(adHigh, adLow, adClose, adATR, adTypicalPrice, adDate, atResults, fAnchor, 2.0!, fHeadRatio / 50, fMaxSlope, nPivotWidth, nStartCalcRec, nEndRec, bReverseSignal, nNumPatterns)
                CalculateHNS(adHigh, adLow, adClose, adATR, adTypicalPrice, adDate, atResults, fAnchor, 2.5!, fHeadRatio / 50, fMaxSlope, nPivotWidth, nStartCalcRec, nEndRec, bReverseSignal, nNumPatterns)
            End If
            ' Runs the equal-proportion pair of sensitivities, 3.0 and 3.5.
            If bDoEqualProportionVariance Then
                CalculateHNS(adHigh, adLow, adClose, adATR, adTypicalPrice, adDate, atResults, fAnchor, 3.0!, fHeadRatio / 50, fMaxSlope, nPivotWidth, nStartCalcRec, nEndRec, bReverseSignal, nNumPatterns)
                CalculateHNS(adHigh, adLow, adClose, adATR, adTypicalPrice, adDate, atResults, fAnchor, 3.5!, fHeadRatio / 50, fMaxSlope, nPivotWidth, nStartCalcRec, nEndRec, bReverseSignal, nNumPatterns)
            End If


            ' atResults stays Nothing when no call added a pattern.
            If atResults Is Nothing Then Return Nothing

            ' Passes the combined results from all sensitivities through the base class's
            ' EliminateMultiplePatterns before returning them.
            FindPatterns = EliminateMultiplePatterns(atResults)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try

    End Function


    '*****************************************************************
    Public Overrides Function FindAllPatterns(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase) As TypePatternData()

        ' Searches the entire series, from record 0 to NumRec - 1, and converts each result into a
        ' TypePatternData with start and end records located by date.
        Const sPROCEDURE As String = "FindAllPatterns"
        Dim sEM As String = String.Empty

        Try


            Dim nIndex As Integer
            Dim uPatternResults() As TypePatternResult = Nothing
            Dim atPatternData() As TypePatternData = Nothing


            'Find ALL the Patterns in this datapark
            uPatternResults = FindPatterns(oDP, oIndicatorLib, uPatternResults, 0, oDP.NumRec - 1)

            ' No patterns, or a failure inside FindPatterns, yields Nothing rather than an empty
            ' array.
            If uPatternResults Is Nothing Then Return Nothing

            'Turn THIS into Actual TypePatternData[]
            ReDim Preserve atPatternData(uPatternResults.Length - 1)

            ' nIndex starts at its default of 0 and advances once per result, so each result fills
            ' the matching slot of atPatternData.
            Dim tResult As TypePatternResult
            'Convert the PatternResult array into an PatternData array
            For Each tResult In uPatternResults

                ' Every record is typed as formed and as medium term, matching what AddPattern
                ' assigns.
                With atPatternData(nIndex)
                    .nType = enuPatternType.enuPatternFormed
                    ' Records are found again by date, so they refer to positions in oDP rather
                    ' than to the scan range.
                    .nStartRec = oDP.FindRecordByDate(tResult.dStartDate)
                    .dStartDate = tResult.dStartDate
                    .nEndRec = oDP.FindRecordByDate(tResult.dEndDate)
                    .dEndDate = tResult.dEndDate
                    .nDirection = tResult.nDirection
                    .nTerm = enuTerm.enuTermMedium
                End With

                ' Recovers the "HS" code from the key assembled in AddPattern.
                atPatternData(nIndex).sPatternCode = GetPatternCodeFromKey(tResult.sPatternKey)
                ' The slope code is the pivot sensitivity as text, for example "1.5";
                ' PlotSpecificPattern converts it back with CSng to replay the pivots at the same
                ' sensitivity.
                atPatternData(nIndex).sSlopeCode = tResult.afMeasurements(0).ToString
                ' Rebuilds the time code the same way AddPattern does. For example, a distance of
                ' 23 bars gives 4.6, which CInt rounds to 5, and 22.5 would round to 4 under
                ' banker's rounding.
                atPatternData(nIndex).sTimeCode = CInt(tResult.afMeasurements(1) / 5).ToString
                nIndex += 1
            Next

            FindAllPatterns = atPatternData
            Return FindAllPatterns

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try

    End Function


    '*****************************************************************
    Public Overrides Sub PlotAllPatterns(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase, oPlot As CSystemPlotBase)

        ' Draws every pattern found in the whole series; an empty series or no patterns draws
        ' nothing.
        Const sPROCEDURE As String = "PlotAllPatterns"
        Dim sEM As String = String.Empty

        Try


            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return

            ' Finding runs again on each call, so the plot always reflects the current data and
            ' parameters.
            Dim atPatternData() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)
            If atPatternData Is Nothing OrElse atPatternData.Length = 0 Then Return

            Dim tResult As TypePatternResult
            'Plot Each Pattern
            Dim nIndex As Integer

            ' Rebuilds a minimal TypePatternResult from each data record, because
            ' PlotSpecificPattern needs only the direction, the dates and the key.
            For nIndex = 0 To atPatternData.Length - 1
                With atPatternData(nIndex)

                    tResult = New TypePatternResult
                    tResult.nDirection = .nDirection
                    tResult.dStartDate = .dStartDate
                    tResult.dEndDate = .dEndDate
                    ' Reassembles the key from the stored term and codes so that
                    ' PlotSpecificPattern can parse the pivot sensitivity back out of it.
                    tResult.sPatternKey = MakePatternKey(.nTerm, .sPatternCode, .sSlopeCode, .sTimeCode)

                    'Plot will ALWAYS plot separate bars
                    PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, .nStartRec, .nEndRec)
                    ' Clears the temporary result so the next pass builds a fresh one.
                    tResult = Nothing

                End With
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try

    End Sub


    '*****************************************************************
    Public Overrides Sub PlotSpecificPattern(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase, oPlot As CSystemPlotBase, tResult As TypePatternResult, nStartRec As Integer, nEndRec As Integer)

        ' Redraws one pattern by replaying the pivot calculation from nStartRec at the sensitivity
        ' stored in the key. When the replay reaches the pattern's end date, it joins the
        ' alternating pivots with polylines and, if enabled, extends the neckline to that bar.
        Const sPROCEDURE As String = "PlotSpecificPattern"
        Dim sEM As String = String.Empty

        Try


            Dim adTypicalPrice() As Single
            Dim adAvgTypical() As Single
            Dim adATR() As Single
            Dim adHigh() As Single
            Dim adLow() As Single
            Dim adClose() As Single
            Dim afPivH() As Single
            Dim alPivH() As Integer
            Dim afPivL() As Single
            Dim alPivL() As Integer
            Dim nNumRecs As Integer
            Dim nColorIndex As Integer
            Dim bFound As Boolean
            Dim nStartCalcRec As Integer
            Dim sTerm As String
            Dim sPatCode As String
            Dim sSlopeCode As String
            Dim sTimeCode As String
            Dim bPlotEqualWidthLines As Boolean

            Dim nRecentPivotType As Integer
            Dim fRecentPivot As Single
            Dim nRecentPivot As Integer

            Dim fSlopeH As Single
            Dim fSlopeL As Single
            Dim nRelStartRec As Integer
            Dim fZigHLast As Single
            Dim fZigLLast As Single


            ' Four slots per pivot array here (upper bound 3), compared with six in CalculateHNS.
            Dim nNumPivots As Integer
            nNumPivots = 3

            ReDim afPivH(nNumPivots)
            ReDim afPivL(nNumPivots)
            ReDim alPivH(nNumPivots)
            ReDim alPivL(nNumPivots)
            ' Two-point buffers reused for every line segment drawn below.
            Dim alHiPivots(1) As Integer
            Dim afHiPivots(1) As Single

            ' Uses the same width parameter as FindPatterns, so the replay also starts nWidth bars
            ' after the pattern's first record.
            Dim nWidth As Integer = ParameterValue(5)
            nNumRecs = nEndRec - nStartRec + 1
            nStartCalcRec = nStartRec + nWidth

            'Need to be able to confirm pattern
            If nStartCalcRec >= nEndRec Then Return

            ' The pivot state must be initialised at nStartCalcRec before the loop feeds bars from
            ' the following record onward.
            adHigh = oDP.ArrHigh
            adLow = oDP.ArrLow
            adClose = oDP.ArrClose

            'Initialize ALL the Pivots to zero
            CPivots.bInitializePivots(adHigh, adLow, adClose, _
                                    nRecentPivotType, fRecentPivot, nRecentPivot, _
                                    alPivL, afPivL, alPivH, afPivH, _
                                    bFound, nNumPivots, nStartCalcRec)

            ' Start record of the pattern by date; a negative value stops drawing.
            nRelStartRec = oDP.FindRecordByDate(tResult.dStartDate)

            If nEndRec <= nStartCalcRec OrElse nRelStartRec < 0 Then Exit Sub
            ' Parameter 6 serves both as the confirmation switch in the search and as the switch
            ' for drawing the extended neckline here.
            bPlotEqualWidthLines = CBool(ParameterValue(6))

            ' sSlopeCode carries the pivot sensitivity that detected the pattern, so the replay
            ' uses the same pivot threshold.
            Call ParseThePatternKey(tResult.sPatternKey, sTerm, sPatCode, sSlopeCode, sTimeCode)


            ' ATR and typical price are needed by bCalculatePivots, and the neckline slope is
            ' scaled by them.
            If Not CInitPat.bInitIndicators(adHigh, adLow, adClose, _
                    adAvgTypical, adATR, adTypicalPrice, _
                    nStartRec, nNumRecs, nStartCalcRec, nWidth, oIndicatorLib) Then Exit Sub

            Dim nRec As Integer
            ' Only bars on which bCalculatePivots returns True are examined, and drawing happens
            ' once, on the bar whose date equals the pattern's end date, after which the loop
            ' exits.
            For nRec = nStartCalcRec + 1 To nEndRec
                'Continue calculation for ALL bars in the datapark


                If CPivots.bCalculatePivots(adHigh(nRec), adLow(nRec), adClose(nRec), _
                                                adTypicalPrice, nRec, _
                                                nRecentPivotType, fRecentPivot, nRecentPivot, _
                                                alPivL, afPivL, alPivH, afPivH, _
                                                CSng(sSlopeCode), bFound, adATR) Then

                    'Draw the Pivots as in the previos Pattern
                    If nRec = oDP.FindRecordByDate(tResult.dEndDate) Then

                        ' For a long pattern the first segment runs from the latest low pivot to
                        ' the close at the end bar; for a short pattern it runs from the latest
                        ' high pivot. IIf evaluates both choices, so both index expressions must
                        ' be in range.
                        alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivL(0), alPivH(0)))
                        alHiPivots(1) = nRec
                        afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivL(0), afPivH(0)))
                        afHiPivots(1) = adClose(nRec)
                        nColorIndex = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 2))
                        ' Colour, style and width come from slot 1 for long and slot 2 for short,
                        ' matching the "Bullish Neckline" and "Bearish Neckline" display entries.
                        oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(nColorIndex), manLineStyle(nColorIndex), manLineWidth(nColorIndex))

                        ' Connects pivot 1 of the pattern's side to pivot 0 of the opposite side,
                        ' continuing the zigzag backwards.
                        alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivL(1), alPivH(1)))
                        alHiPivots(1) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivH(0), alPivL(0)))
                        afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivL(1), afPivH(1)))
                        afHiPivots(1) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivH(0), afPivL(0)))
                        oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(nColorIndex), manLineStyle(nColorIndex), manLineWidth(nColorIndex))

                        ' Joins the two pivots at index 0, one high and one low.
                        alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivH(0), alPivL(0)))
                        alHiPivots(1) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivL(0), alPivH(0)))
                        afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivH(0), afPivL(0)))
                        afHiPivots(1) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivL(0), afPivH(0)))
                        oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(nColorIndex), manLineStyle(nColorIndex), manLineWidth(nColorIndex))

                        ' Connects pivot 2 of the pattern's side to pivot 1 of the opposite side.
                        alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivL(2), alPivH(2)))
                        alHiPivots(1) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivH(1), alPivL(1)))
                        afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivL(2), afPivH(2)))
                        afHiPivots(1) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivH(1), afPivL(1)))
                        oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(nColorIndex), manLineStyle(nColorIndex), manLineWidth(nColorIndex))

                        ' Joins the two pivots at index 1, one high and one low.
                        alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivH(1), alPivL(1)))
                        alHiPivots(1) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivL(1), alPivH(1)))
                        afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivH(1), afPivL(1)))
                        afHiPivots(1) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivL(1), afPivH(1)))
                        oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(nColorIndex), manLineStyle(nColorIndex), manLineWidth(nColorIndex))

                        ' The last zigzag segment is drawn only when nRelStartRec is smaller than
                        ' the pivot array length (4 here); it is then used as a pivot index.
                        If nRelStartRec < alPivH.Length Then

                            ' Connects the opposite-side pivot at index nRelStartRec to pivot 2 of
                            ' the pattern's side.
                            alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivH(nRelStartRec), alPivL(nRelStartRec)))
                            alHiPivots(1) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivL(2), alPivH(2)))
                            afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivH(nRelStartRec), afPivL(nRelStartRec)))
                            afHiPivots(1) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivL(2), afPivH(2)))
                            oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(nColorIndex), manLineStyle(nColorIndex), manLineWidth(nColorIndex))

                        End If

                        ' The neckline is the line through pivots 0 and 1 of the side opposite the
                        ' head, extended from pivot 1 to the current bar.
                        If bPlotEqualWidthLines Then
                            'Based on the FIRST 2 pivots - draw a trendline up to the current bar
                            fSlopeH = (afPivH(0) - afPivH(1)) / (alPivH(0) - alPivH(1)) / adATR(nRec)
                            ' Dividing by adATR(nRec) and multiplying again by the same value
                            ' cancels, so fZigHLast is the straight-line value; for example, highs
                            ' of 108 at bar 40 and 108.05 at bar 50 give 108.075 at bar 55.
                            fZigHLast = fSlopeH * adATR(nRec) * (nRec - alPivH(1)) + afPivH(1)
                            ' The low-side neckline is computed the same way from low pivots 0 and
                            ' 1, and the short direction uses it.
                            fSlopeL = (afPivL(0) - afPivL(1)) / (alPivL(0) - alPivL(1)) / adATR(nRec)
                            fZigLLast = fSlopeL * (nRec - alPivL(1)) * adATR(nRec) + afPivL(1)

                            ' Long patterns extend the high-pivot line and short patterns the
                            ' low-pivot line.
                            alHiPivots(0) = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, alPivH(1), alPivL(1)))
                            alHiPivots(1) = nRec
                            afHiPivots(0) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, afPivH(1), afPivL(1)))
                            afHiPivots(1) = CSng(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, fZigHLast, fZigLLast))
                            ' The extension is drawn in plot slot 0.
                            oPlot.PlotPricePolyLine(alHiPivots, afHiPivots, 2, manLineColor(0), manLineStyle(0), manLineWidth(0))
                        End If

                        Exit For
                    End If


                End If

            Next




        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try


    End Sub

    '*****************************************************************
    Private Sub CalculateHNS(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
                            ByVal afATR() As Single, ByVal afTypicalPrice() As Single, ByVal adDate() As Date, _
                            ByRef atResults() As TypePatternResult, _
                            ByVal fAnchor As Single, _
                            ByVal fPivotSense As Single, ByVal fHeadRatio As Single, ByVal fMaxSlope As Single, _
                            ByVal nWidth As Integer, ByVal nStart As Integer, ByVal nEndRec As Integer, ByVal bTrendline As Boolean, _
                            ByRef nPatterns As Integer)

        ' Walks bars nStart to nEndRec, updates pivots with fPivotSense, and on each bar that
        ' bCalculatePivots accepts tests for an inverse formation (recorded as long) or a top
        ' formation (recorded as short). Each match is appended through AddPattern. A match clears
        ' bValidZig, so both tests stay off until that flag, passed to bCalculatePivots on every
        ' bar, becomes True again.
        Dim bValidZig As Boolean
        Dim bValidShort As Boolean
        Dim bValidLong As Boolean
        Dim bValidLongPivotClose As Boolean
        Dim bValidShortPivotClose As Boolean
        Dim bGoodPivotWidth As Boolean
        Dim bValidLongRange As Boolean
        Dim bValidShortRange As Boolean
        Dim bValid As Boolean


        Dim fLongSlope As Single
        Dim fShortSlope As Single
        Dim fZigLast As Single
        Dim fHeight As Single
        Dim nPrevPivotH As Integer
        Dim nRecentPivot As Integer
        ' Six slots per pivot array (upper bound 5); the tests below read indices 0 to 2.
        Dim nNumPivots As Integer = 5
        Dim afHighPivots(nNumPivots) As Single
        Dim alHighPivots(nNumPivots) As Integer
        Dim afLowPivots(nNumPivots) As Single
        Dim alLowPivots(nNumPivots) As Integer
        Dim nRecentPivotType As Integer
        Dim fRecentPivot As Single


        ' Pivot state must be seeded at nStart before the loop, since bCalculatePivots works
        ' incrementally from it.
        CPivots.bInitializePivots(afHigh, afLow, afClose, _
                nRecentPivotType, fRecentPivot, nRecentPivot, _
                alLowPivots, afLowPivots, alHighPivots, afHighPivots, _
                bValidZig, nNumPivots, nStart)

        Dim nPrevPivotL As Integer, nIndex As Integer


        ' Bars rejected by bCalculatePivots are skipped without testing either shape.
        For nIndex = nStart To nEndRec

            If Not CPivots.bCalculatePivots(afHigh(nIndex), afLow(nIndex), afClose(nIndex), _
                                             afTypicalPrice, nIndex, _
                                             nRecentPivotType, fRecentPivot, nRecentPivot, _
                                             alLowPivots, afLowPivots, alHighPivots, afHighPivots, _
                                             fPivotSense, bValidZig, afATR) Then Continue For

            ' When the recent pivot type is 1, low pivot 1 must sit more than fHeadRatio ATR
            ' (measured at its own bar) below low pivots 0 and 2. In addition, high 0 must exceed
            ' low 2 and low 0 must stay under high 1, which gives an inverse head with a shoulder
            ' on each side.
            If nRecentPivotType = 1 And bValidZig Then

                fShortSlope = (afHighPivots(0) - afHighPivots(1)) / (alHighPivots(0) - alHighPivots(1))
                ' Normalises the neckline slope per bar by the current ATR so the limit does not
                ' depend on price scale; for example, a rise of 0.05 over 10 bars with an ATR of 2
                ' gives 0.0025.
                fShortSlope /= afATR(nIndex)

                'High point priors to BOTH LAST shoulders
                bValidShort = afLowPivots(0) > afLowPivots(1) + fHeadRatio * afATR(alLowPivots(1)) And _
                              afLowPivots(2) > afLowPivots(1) + fHeadRatio * afATR(alLowPivots(1)) And _
                              afHighPivots(0) > afLowPivots(2) And afLowPivots(0) < afHighPivots(1)
                ' Height is the combined distance of the two neckline highs above the head, scaled
                ' by the anchor; for example, highs of 110 and 108 over a head of 100 with anchor
                ' 3 give (218 - 200) * 3 = 54.
                fHeight = (afHighPivots(0) + afHighPivots(1) - 2 * afLowPivots(1)) * fAnchor

                ' The anchor check receives low 2 plus that height along with the limits 300 and
                ' 2, and it supplies nPrevPivotH, which becomes the pattern's start record.
                bValidLongRange = CAnchor.bGoodLongAnchor(alLowPivots, afLowPivots, alHighPivots, afHighPivots, _
                        afLowPivots(2) + fHeight, 300, 2, nPrevPivotH)

                ' Pivot high 2 must lie within 199 bars of the current bar, and the normalised
                ' slope must lie strictly within plus or minus fMaxSlope / 500; with the default
                ' of 2, that bound is 0.004.
                bValidShortPivotClose = (nIndex - alHighPivots(2) < 200) And fShortSlope > -fMaxSlope / 500 And fShortSlope < fMaxSlope / 500

                ' With confirmation on, the close must be above the neckline through high pivots 1
                ' and 0, extended to this bar; with it off, the shape alone is enough.
                If bTrendline Then
                    fZigLast = fShortSlope * afATR(nIndex) * (nIndex - alHighPivots(1)) + afHighPivots(1)
                    bValid = afClose(nIndex) > fZigLast
                Else
                    bValid = True
                End If

                ' The spacing of the pivots around nIndex is checked against the pivot width
                ' parameter, with 3 as the further argument.
                bGoodPivotWidth = CAnchor.bGoodPivotWidth(alLowPivots, alHighPivots, nIndex, nWidth, 3)

                If bValidShort And bValidShortPivotClose And bValidLongRange And bValid And bGoodPivotWidth Then

                    'Verify if it is a good pattern. If so, 
                    'then don't look for more patterns
                    bValidZig = False

                    ' Records the span from the anchor record to this bar as long; the length
                    ' stored is the record difference between low pivots 0 and 1.
                    AddPattern(atResults, nPatterns, adDate(nPrevPivotH), adDate(nIndex), CPatternBase.enuSignalSign.enuLong, fPivotSense, alLowPivots(0) - alLowPivots(1))
                End If


            ElseIf nRecentPivotType = -1 And bValidZig Then


                ' Mirror test for pivot type -1: high pivot 1 must rise more than fHeadRatio ATR
                ' above high pivots 0 and 2, low 0 must be under high 2 and high 0 must exceed low
                ' 1, which gives a top whose neckline runs through low pivots 1 and 0.
                fLongSlope = (afLowPivots(0) - afLowPivots(1)) / (alLowPivots(0) - alLowPivots(1))
                fLongSlope /= afATR(nIndex)

                'High point priors to BOTH LAST shoulders
                bValidLong = afHighPivots(0) < afHighPivots(1) - fHeadRatio * afATR(alHighPivots(1)) And _
                             afHighPivots(2) < afHighPivots(1) - fHeadRatio * afATR(alHighPivots(1)) And _
                             afLowPivots(0) < afHighPivots(2) And afHighPivots(0) > afLowPivots(1)
                ' Height is the distance of the head above the two neckline lows, scaled by the
                ' anchor; for example, a head of 120 and lows of 110 and 112 with anchor 3 give
                ' (240 - 222) * 3 = 54.
                fHeight = (2 * afHighPivots(1) - afLowPivots(0) - afLowPivots(1)) * fAnchor

                ' The projection of high 2 minus the height goes to the short-side anchor check,
                ' which supplies nPrevPivotL as the start record.
                bValidShortRange = CAnchor.bGoodShortAnchor(alLowPivots, afLowPivots, alHighPivots, afHighPivots, _
                    afHighPivots(2) - fHeight, 300, 2, nPrevPivotL)

                ' Low pivot 2 must lie within 199 bars, and the neckline slope through the lows
                ' must lie within the same plus or minus fMaxSlope / 500 band.
                bValidLongPivotClose = (nIndex - alLowPivots(2) < 200) And fLongSlope < fMaxSlope / 500 And fLongSlope > -fMaxSlope / 500


                If bTrendline Then
                    ' With confirmation on, the close must fall below the neckline through low
                    ' pivots 1 and 0, extended to this bar.
                    fZigLast = fLongSlope * (nIndex - alLowPivots(1)) * afATR(nIndex) + afLowPivots(1)
                    bValid = afClose(nIndex) < fZigLast
                Else
                    bValid = True
                End If

                ' Uses the same pivot-spacing check as the long branch.
                bGoodPivotWidth = CAnchor.bGoodPivotWidth(alLowPivots, alHighPivots, nIndex, nWidth, 3)

                If bValidLong And bValidLongPivotClose And bValidShortRange And bValid And bGoodPivotWidth Then

                    'Verify if it is a good pattern. If so, 
                    'then don't look for more patterns
                    bValidZig = False

                    ' Records the match as short; the length stored is the record difference
                    ' between high pivots 0 and 1.
                    AddPattern(atResults, nPatterns, adDate(nPrevPivotL), adDate(nIndex), CPatternBase.enuSignalSign.enuShort, fPivotSense, alHighPivots(0) - alHighPivots(1))

                End If
            End If
        Next

    End Sub


    '*****************************************************************
    Private Sub AddPattern(ByRef atResults() As TypePatternResult, _
                        ByRef nNumPatterns As Integer, _
                        ByVal dStartDate As Date, ByVal dEndDate As Date, _
                        ByVal nDirection As enuSignalSign, _
                        ByVal fPivotSense As Single, ByVal nLength As Integer)
        ' Grows atResults by one slot at index nNumPatterns, so the counter must equal the current
        ' count; ReDim Preserve keeps earlier results, and the slot's measurement array is sized
        ' with upper bound NumMeasurements.
        ReDim Preserve atResults(nNumPatterns)
        ReDim atResults(nNumPatterns).afMeasurements(NumMeasurements)

        With atResults(nNumPatterns)
            .sPatternName = msName
            .dStartDate = dStartDate
            .dEndDate = dEndDate
            ' The form date equals the end date, which is the bar where the pattern was accepted.
            .dFormDate = dEndDate
            .nDirection = nDirection
            .nType = enuPatternType.enuPatternFormed

            ' Slot 0 keeps the pivot sensitivity and slot 1 the bar distance; FindAllPatterns
            ' turns them back into slope and time codes.
            .afMeasurements(0) = fPivotSense
            .afMeasurements(1) = nLength

            Dim nTerm As enuTerm = enuTerm.enuTermMedium
            .nTerm = nTerm

            Dim sPatternCode As String = "HS"
            .sDescription = HEAD_SHOULDERS
            ' The key encodes the medium term, "HS", the sensitivity text and the distance divided
            ' by five; for example, sensitivity 2.5 and a distance of 12 produce "2.5" and "2".
            Dim sPatternKey As String = MakePatternKey(nTerm, sPatternCode, _
                                fPivotSense.ToString, CInt(nLength / 5).ToString)
            .sPatternKey = sPatternKey
        End With

        atResults(nNumPatterns).bCPRM3 = True

        ' Advancing the counter makes the next call write into a new slot instead of overwriting
        ' this one.
        nNumPatterns = nNumPatterns + 1

    End Sub


    ''' <summary>
    ''' Returns False for an index outside the flag array and True for any index inside it; the flag
    ''' values are not read.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParameterEditable(nIndex As Integer) As Boolean
        Get
            Const sPROCEDURE As String = "ParameterEditable"
            Dim sEM As String = String.Empty
            Dim bResult As Boolean
            Try


                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    bResult = False
                    Return bResult
                End If


                bResult = True

                Return bResult

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing; the two measurements declared in the constructor are filled per result by
    ''' AddPattern instead.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase, nIndex As Integer) As Single()

        Const sPROCEDURE As String = "CalculateSystemMeasurements"
        Dim sEM As String = String.Empty

        Try


            'There are NO System Measurements for this Pattern
            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
        End Try

    End Function
    '*****************************************************************
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            ' Always False; every result is tagged with the medium term regardless.
            Const sPROCEDURE As String = "UsesTerm"
            Dim sEM As String = String.Empty

            Try

                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM)
            End Try
        End Get

    End Property

End Class
