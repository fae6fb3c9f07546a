Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternCupHandle
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Cup and Handle", "CUP", "A rounded cup between two lips of about equal height, then a short handle that stays within the cup before price breaks out above the right lip.")
        InitializeDisplaySettings(1, New String() {"Cup and Handle"})
        InitializeParameters(5, New String() {"Band Width (ATR)", "Cup Bottom Length", "Maximum Cup Length", "Minimum Handle Length", "Maximum Handle Length"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {3, 10, 100, 3, 15})
        mabParmIsEditable = New Boolean() {True, True, True, True, True}
        InitializeSystemMeasurements(2, New String() {"Length", "Pivot Position"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub
    Private mabParmIsEditable() As Boolean
    Private mbSystemRun As Boolean

    ''' <summary>
    ''' Stops at the first failing rule with sErrorDescription set and returns False. The ordering
    ''' checks run before the sign check. On success sErrorDescription is left as passed in. A
    ''' caught exception also returns False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sProcName As String = "ValidParameters"
        Dim sStack As String = String.Empty

        Try
            'PARAMETERS!!!!
            'VPARAM 0001 TICKSTODAY
            'VPARAM 0002 MINCUPLENGTH
            'VPARAM 0003 MAXCUPLENGTH
            'VPARAM 0004 MINHANDLEPERIODS
            'VPARAM 0005 MAXHANDLEPERIODS

            If mafParamValue(2) < mafParamValue(1) Then
                sErrorDescription = "Max Length can't be smaller than Min Length!"
                ValidParameters = False
                Exit Function
            End If

            If mafParamValue(4) < mafParamValue(3) Then
                sErrorDescription = "Max Handle Size can't be smaller than Min handle Size!"
                ValidParameters = False
                Exit Function
            End If


            If mafParamValue(0) >= 0 And mafParamValue(1) >= 0 And mafParamValue(2) >= 0 And mafParamValue(3) >= 0 And mafParamValue(4) >= 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If

            Exit Function
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Any code other than "CUP" returns Nothing.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(sCode As String) As String
        Dim sProcName As String = "PatternDescriptionFromKey"
        Dim sStack As String = String.Empty

        Try

            Select Case sCode
                Case "CUP"
                    PatternDescriptionFromCode = "Cup and Handle"
            End Select

            Exit Function
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Dim sProcName As String = "GetAllPatternCodes"
        Dim sStack As String = String.Empty

        Try
            ' Must list every code PatternDescriptionFromCode recognises.
            GetAllPatternCodes = New String(0) {"CUP"}

            Exit Function
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(sKey As String) As String
        Dim sProcName As String = "GetPatternCodeFromKey"
        Dim sStack As String = String.Empty
        Dim sCode As String

        Dim sPeriodCode As String
        Dim sLengthCode As String
        Dim sTimeCode As String

        Try
            Call ParseThePatternKey(sKey, sPeriodCode, sCode, sLengthCode, sTimeCode)
            GetPatternCodeFromKey = sCode

            Exit Function
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function


    Public Overrides Property SystemRun As Boolean
        Get
            Dim sProcName As String = "SystemRun::get"
            Dim sStack As String = String.Empty

            Try
                SystemRun = mbSystemRun
                Exit Property
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
            End Try
        End Get
        Set(value As Boolean)
            mbSystemRun = value
        End Set
    End Property

    ''' <summary>
    ''' Scans each candidate form bar j, then each left lip i behind it. It appends a pattern for
    ''' the first cup that passes the lip, rim and centre tests and then breaks out of a handle,
    ''' and goes on with the form bar after that breakout. Because atResults is passed ByVal, the
    ''' ReDim in AddPattern replaces only the local array, so found patterns reach the caller only
    ''' through the return value.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sProcName As String = "FindPatterns"
        Dim sStack As String = String.Empty

        Dim k As Integer

        Dim i As Integer
        Dim j As Integer

        Dim lStartRecent As Integer
        Dim lTempNumRec As Integer
        Dim dStartDates() As Date
        Dim afClose() As Single
        Dim afOpen() As Single

        Dim fLeftSupportVal As Single
        Dim fAverageDistance As Single
        Dim lNumRec As Integer
        Dim lUpperHeight As Single
        Dim nRightPivot As Integer
        Dim fLeftResistanceVal As Single
        Dim lNumAdded As Integer
        Dim fLowerSlope As Single
        Dim nLeftSupportPivot As Integer
        Dim lLeftX As Integer
        Dim nLeftPivot As Integer
        Dim fStartHeight As Single

        Dim b As Boolean

        Dim fSlopeMultiple As Single = 1


        Try
            '   IF CHART HAS NO DATA THEN EXIT FUNCTION...THERE IS NOTHING TO DO!
            If oDP Is Nothing Then
                FindPatterns = Nothing
                Exit Function
            End If
            If oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            lTempNumRec = oDP.NumRec

            dStartDates = oDP.ArrDate()
            afOpen = oDP.ArrOpen()
            afClose = oDP.ArrClose()

            ' Starting at least MINCUPLENGTH bars in keeps k = j - MINCUPLENGTH at zero or above.
            ' Parameter values pass through CInt, which rounds halves to even, so 2.5 becomes 2.
            lStartRecent = Math.Max(nStartRec, CInt(mafParamValue(1)))

            For j = lStartRecent To Math.Min(nEndRec, lTempNumRec - 1)
                k = j - CInt(mafParamValue(1))

                Call FindSupportResistance(afOpen, afClose, k, j, lLeftX, fLeftSupportVal, nLeftSupportPivot, fLeftResistanceVal)

                ' The window k..j must form a band narrower than ATR(j) times parameter 0, and bar
                ' j must close above its top. With ATR 1.5 and parameter 0 of 2, the band must be
                ' under 3.
                If (Math.Abs(fLeftSupportVal - fLeftResistanceVal) < oDP.ATR(j) * mafParamValue(0)) AndAlso (afClose(j) > fLeftResistanceVal) Then
                    ' look for a high or low point within mafParamValue(2) days to form the left cup lip
                    'Set where we will start from for the cup measurement
                    For i = k To Math.Max(j - CInt(mafParamValue(2)), 1) Step -1

                        ' The loop's lower bound of 1 keeps i - 1 a valid index. A lip is a bar i
                        ' whose previous bar's body reaches the band's resistance or support.
                        If Math.Max(afOpen(i - 1), afClose(i - 1)) >= fLeftResistanceVal Or Math.Min(afOpen(i - 1), afClose(i - 1)) <= fLeftSupportVal Then
                            Call Me.CalculateMeasurements(oDP, afClose, afOpen, i, j, lLeftX, fLeftSupportVal, nLeftSupportPivot, fLeftResistanceVal, lNumRec, fAverageDistance, fLowerSlope, fStartHeight, nRightPivot, nLeftPivot)

                            ' Position of the left support pivot across the cup as a fraction of
                            ' its length: i = 100, lLeftX = 110, j = 140 give 10 / 40 = 0.25.
                            lUpperHeight = (lLeftX - i) / lNumRec

                            ' The two rims, body tops at i and j, must sit within fSlopeMultiple
                            ' ATRs of each other.
                            If (Math.Abs(Math.Max(afOpen(j), afClose(j)) - Math.Max(afOpen(i), afClose(i)))) < (oDP.ATR(j) * fSlopeMultiple) Then
                                'CHECK THAT THINGS DON'T GET TOO CLOSE TO THE CENTER OF THE CUP
                                b = True
                                ' Middle-third check: every body top between i + length/3 and j -
                                ' length/3 must stay at or below two thirds of the way up the
                                ' band. Support 10 and resistance 16 give a ceiling of 14. The
                                ' bounds are converted to Integer, and from here on lTempNumRec no
                                ' longer holds the record count, so later bounds read oDP.NumRec.
                                For lTempNumRec = i + (lNumRec / 3) To j - (lNumRec / 3)
                                    b = b And (Math.Max(afOpen(lTempNumRec), afClose(lTempNumRec)) <= fLeftSupportVal + (((fLeftResistanceVal - fLeftSupportVal) / 3) * 2))
                                Next
                                If b Then
                                    ' TRY TO FIND THE CLOSING OF PRICES GREATER THAN OPEN OF HIGH.  IT SHOULD SHOW RISE IN PRICE
                                    ' OUT OF "HANDLE".  MOVE STARTING POINT TO THERE
                                    For lTempNumRec = j + 1 To Math.Min(oDP.NumRec - 1, j + CInt(Me.ParameterValue(4)))
                                        ' The handle ends at the first bar, within
                                        ' MAXHANDLEPERIODS after j, whose body top rises above bar
                                        ' j's body bottom.
                                        If Math.Max(afOpen(lTempNumRec), afClose(lTempNumRec)) > Math.Min(afOpen(j), afClose(j)) Then
                                            ' The pattern counts only if that bar is at least
                                            ' MINHANDLEPERIODS after j. It is recorded with start
                                            ' i, form j and end at that bar.
                                            If (lTempNumRec - j) >= CInt(Me.ParameterValue(3)) Then
                                                Call AddPattern(atResults, lNumAdded, dStartDates(i), dStartDates(j), dStartDates(lTempNumRec), enuSignalSign.enuLong, lNumRec, lUpperHeight)
                                                ' Moving j to the breakout bar makes the outer scan
                                                ' continue after it; the lip and handle scans of
                                                ' this form bar end here.
                                                j = lTempNumRec
                                                GoTo NextFormBar
                                            Else
                                                ' ELSE, IT'S IMMEDIATELY OUT - SO KICK IT OFF THE LIST
                                                If Math.Min(afOpen(lTempNumRec), afClose(lTempNumRec)) > Math.Min(afOpen(j), afClose(j)) Then
                                                    ' A bar whose whole body clears bar j's body bottom
                                                    ' before the minimum handle length ends the search
                                                    ' for this lip. A bar that only straddles that level
                                                    ' lets the search continue.
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

                    Next
                End If

NextFormBar:
            Next

            If atResults Is Nothing Then
                FindPatterns = Nothing
            Else
                FindPatterns = EliminateMultiplePatterns(atResults)
            End If
            Exit Function
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Function FindAllPatterns(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sProcName As String = "FindAllPatterns"
        Dim sStack As String = String.Empty
        Dim atAllPatterns() As TypePatternData = Nothing
        Dim atResults() As TypePatternResult = Nothing
        Dim nTempStorage As Integer
        Dim tResult As TypePatternResult

        Try
            ' Searches the full record range in one pass.
            atResults = FindPatterns(oDP:=oDP, oIndicatorLib:=oIndicatorLib, atResults:=atResults, nStartRec:=0, nEndRec:=oDP.NumRec - 1)

            If atResults Is Nothing Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            ' One pattern record per result, in result order.
            ReDim Preserve atAllPatterns(atResults.Length - 1)

            For Each tResult In atResults
                With atAllPatterns(nTempStorage)
                    '  patterns type...
                    .nType = enuPatternType.enuPatternFormed

                    '   beginning and end of entire pattern record...
                    .nStartRec = oDP.FindRecordByDate(tResult.dStartDate)
                    .dStartDate = tResult.dStartDate
                    .nEndRec = oDP.FindRecordByDate(tResult.dEndDate)
                    .dEndDate = tResult.dEndDate

                    '  direction....
                    .nDirection = tResult.nDirection

                    '   default the term and list applicable codes for each pattern...
                    .nTerm = enuTerm.enuTermShort
                    atAllPatterns(nTempStorage).sPatternCode = "CUP"
                    ' These two codes must be built the same way as the key in AddPattern: length
                    ' / 5 through CInt, and pivot position through DiscretizeLength. Otherwise
                    ' codes and keys disagree. Length is a whole number, so length / 5 never ends
                    ' in .5 and half-to-even rounding never applies: 23 gives 5, 22 gives 4.
                    atAllPatterns(nTempStorage).sSlopeCode = CInt(tResult.afMeasurements(0) / 5)
                    atAllPatterns(nTempStorage).sTimeCode = DiscretizeLength(tResult.afMeasurements(1), 1)
                    nTempStorage = nTempStorage + 1
                End With
            Next tResult

            FindAllPatterns = atAllPatterns

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Sub PlotAllPatterns(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase, oPlot As CSystemPlotBase)
        Dim sProcName As String = "PlotAllPatterns"
        Dim sStack As String = String.Empty
        Dim atAllPatterns() As TypePatternResult
        Dim nPatternCounter As Integer
        Dim tResult As TypePatternResult

        Try
            '   IF CHART HAS NO DATA THEN EXIT FUNCTION...THERE IS NOTHING TO DO!
            If oDP Is Nothing Then
                Exit Sub
            End If
            If oDP.NumRec = 0 Then
                Exit Sub
            End If

            'get the results of all the patterns: dates and measurements, not the plotted values; unlike
            'FindAllPatterns' list, they keep the form date that the plot starts from
            atAllPatterns = FindPatterns(oDP:=oDP, oIndicatorLib:=oIndicatorLib, atResults:=Nothing, nStartRec:=0, nEndRec:=oDP.NumRec - 1)

            If atAllPatterns Is Nothing OrElse atAllPatterns.Length = 0 Then
                Exit Sub
            End If

            'step through the CPRM3 patterns and plot them
            For nPatternCounter = 0 To atAllPatterns.Length - 1

                tResult = atAllPatterns(nPatternCounter)

                'plotted values need to be retrieved on the fly here...they are not actually available through the results
                Call Me.PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, oDP.FindRecordByDate(tResult.dStartDate), oDP.FindRecordByDate(tResult.dEndDate))

                ' Reset so no field from one pattern carries into the next call.
                tResult = New TypePatternResult()
            Next nPatternCounter

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try

    End Sub

    Public Overrides Sub PlotSpecificPattern(oDP As CNSDPBase, oIndicatorLib As CIndicatorLibBase, oPlot As CSystemPlotBase, tResult As TypePatternResult, nStartRec As Integer, nEndRec As Integer)
        Dim sProcName As String = "PlotPattern"
        Dim sStack As String = String.Empty

        Dim bBearish As Boolean

        Dim fXSumSquared As Single

        Dim nDir As Integer
        Dim nFormRec As Integer

        Dim i As Integer

        Dim fSlope As Single
        Dim fAverageDistance As Single

        Dim nPivotRec As Integer

        Dim fPivotHeight As Single

        Dim nSupportX As Integer
        Dim fSupportVal As Single
        Dim nResistanceX As Integer
        Dim fResistanceVal As Single

        Dim fLeftSlope As Single
        Dim nLeftPivot As Integer

        Dim fStartVal As Single
        Dim fEndVal As Single

        Dim fUpperY As Single
        Dim nUpperX As Single

        Dim fMiddleY As Single
        Dim nMiddleX As Single
        Dim fMiddleOne As Single

        Dim fLowerY As Single
        Dim nLowerX As Single
        Dim fLowerOne As Single

        Dim fYSum As Single
        Dim fZSum As Single
        Dim fSupportY As Single

        Dim fA As Single
        Dim fB As Single
        Dim fC As Single

        Dim afTrendLine() As Single
        Dim afOpen() As Single
        Dim afClose() As Single

        Try
            '   IF CHART HAS NO DATA THEN EXIT FUNCTION...THERE IS NOTHING TO DO!
            If oDP Is Nothing Then
                Exit Sub
            End If
            If oDP.NumRec = 0 Then
                Exit Sub
            End If

            afOpen = oDP.ArrOpen()
            afClose = oDP.ArrClose()

            '  set up some working variables here...
            bBearish = (tResult.nDirection = enuSignalSign.enuLong)
            nDir = IIf(bBearish, 1, 0)

            'find the pivot record of the form date...
            nFormRec = oDP.FindRecordByDate(tResult.dFormDate)
            ' A form date missing from the data ends the plot with nothing drawn.
            If nFormRec < 0 Then Exit Sub

            'find support...
            Call FindSupportResistance(afOpen, afClose, nStartRec, nFormRec, nSupportX, fSupportVal, nResistanceX, fResistanceVal)
            nPivotRec = nSupportX
            fPivotHeight = fSupportVal

            Call FitTrendline(afOpen, afClose, nStartRec, nFormRec, nPivotRec, fPivotHeight, oDP.TickSize, True, fSlope, fAverageDistance, fStartVal, fEndVal, nLeftPivot)

            ' Each row is x², x, 1 for the start, pivot and form records. The right-hand sides are
            ' the body bottom at start, the pivot height and the body bottom at form, so fA, fB,
            ' fC are the curve y = fA·x² + fB·x + fC plotted below. Points (0, 10), (5, 8), (10,
            ' 10) give 0.08, -0.8, 10.
            fXSumSquared = nStartRec ^ 2
            fUpperY = nStartRec
            nUpperX = 1

            fMiddleY = nPivotRec ^ 2
            nMiddleX = nPivotRec
            fMiddleOne = 1

            fLowerY = nFormRec ^ 2
            nLowerX = nFormRec
            fLowerOne = 1

            'Calculate Resistance
            fYSum = Math.Min(afOpen(nStartRec), afClose(nStartRec))
            fZSum = fPivotHeight
            'Calculate Support
            fSupportY = Math.Min(afOpen(nFormRec), afClose(nFormRec))
            'Calculate the matrices
            Call Cramer(fXSumSquared, fUpperY, nUpperX, fMiddleY, nMiddleX, fMiddleOne, fLowerY, nLowerX, fLowerOne, fYSum, fZSum, fSupportY, fA, fB, fC)
            fLeftSlope = fA * (nLeftPivot ^ 2) + fB * nLeftPivot + fC

            ' If the left pivot's body bottom lies above the curve, or the curve is exactly 0
            ' there, the curve is refitted with the left pivot in place of the support pivot as
            ' the middle point.
            If Math.Min(afOpen(nLeftPivot), afClose(nLeftPivot)) > fLeftSlope OrElse fLeftSlope = 0 Then
                'Calculate the matrices
                fMiddleY = nLeftPivot ^ 2
                nMiddleX = nLeftPivot
                fZSum = Math.Min(afOpen(nLeftPivot), afClose(nLeftPivot))
                Call Cramer(fXSumSquared, fUpperY, nUpperX, fMiddleY, nMiddleX, fMiddleOne, fLowerY, nLowerX, fLowerOne, fYSum, fZSum, fSupportY, fA, fB, fC)
            End If


            'We now draw the line from the first selected point on the left to the form point
            ReDim afTrendLine(nEndRec)
            ' afTrendLine has nEndRec + 1 slots and only start through form are filled, so
            ' nFormRec must not exceed nEndRec.
            For i = nStartRec To nFormRec
                afTrendLine(i) = fA * i ^ 2 + fB * i + fC
            Next i

            With oPlot
                .PlotPriceIndicator(nStartRec, nFormRec, afTrendLine, manLineColor(0), manLineStyle(0), manLineWidth(0))
                ' The handle is drawn flat from the form bar to nEndRec at the curve's value at
                ' the form bar.
                .PlotPriceLine(nFormRec, afTrendLine(nFormRec), nEndRec, afTrendLine(nFormRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
            End With

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try

    End Sub

    Private Sub CalculateMeasurements(ByVal oDP As CNSDPBase, ByVal afClose() As Single, ByVal afOpen() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nXSupport As Integer, ByVal fSupport As Single, ByVal nXResistance As Integer, ByVal fResistance As Single, ByRef nLength As Integer, ByRef fLowerSlope As Single, ByRef fHigherSlope As Single, ByRef fStartHeight As Single, ByRef nHighPivot As Integer, ByRef nLowPivot As Integer)
        Dim fStartVal As Single
        Dim fSupportStart As Single
        Dim fHighVal As Single
        Dim fSupportVal As Single


        ' Cup length in bars: 100 to 140 gives 40.
        nLength = nEndRec - nStartRec

        fLowerSlope = FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXSupport, fSupport, oDP.TickSize, True, 0, 0, fSupportStart, fSupportVal, nLowPivot)
        fHigherSlope = FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXResistance, fResistance, oDP.TickSize, False, 0, 0, fStartVal, fHighVal, nHighPivot)

        ' Gap between the fitted resistance and support lines at the start bar, in ATRs: 52 and 48
        ' with ATR 2 give 2.
        fStartHeight = Math.Abs((fStartVal - fSupportStart) / oDP.ATR(nStartRec))
    End Sub

    Private Sub AddPattern(ByRef atResults() As TypePatternResult, ByRef nNumPatterns As Integer, ByVal dStartDate As Date, ByVal dFormDate As Date, ByVal dEndDate As Date, ByVal nDirection As enuSignalSign, ByVal nLength As Integer, ByVal fPivotPosition As Single)
        '   adds another pattern to the array

        '  get room in TypePatternResult (atResults) and the measurements array (afMeasurements)...
        ReDim Preserve atResults(nNumPatterns)
        ' Slots 0 and 1 are written below, so NumMeasurements must be at least 2.
        ReDim atResults(nNumPatterns).afMeasurements(Me.NumMeasurements - 1)

        '   record the name of the pattern...
        atResults(nNumPatterns).sPatternName = msName

        '   record the start date, latest date of the pattern, the form date and direction...
        atResults(nNumPatterns).dStartDate = dStartDate
        atResults(nNumPatterns).dEndDate = dEndDate
        atResults(nNumPatterns).dFormDate = dFormDate
        atResults(nNumPatterns).nDirection = enuSignalSign.enuLong
        atResults(nNumPatterns).sDescription = "Cup and Handle"
        atResults(nNumPatterns).nType = enuPatternType.enuPatternFormed
        '  record the measurements...
        '   note...some additional manipulations are usually done to prepare the values for
        '   return....refer to a pattern that is already included in the evaluator for guidance
        '   on what exactly is required for a specific pattern.
        atResults(nNumPatterns).afMeasurements(0) = nLength
        atResults(nNumPatterns).afMeasurements(1) = fPivotPosition

        '   record the key for the pattern...
        Dim nTerm As enuTerm = enuTerm.enuTermShort
        Dim sKey As String

        ' Keep in step with the slope and time codes built in FindAllPatterns.
        sKey = MakePatternKey(nTerm, "CUP", CInt(nLength / 5), DiscretizeLength(fPivotPosition, 1).ToString)
        atResults(nNumPatterns).sPatternKey = sKey

        '   set CPRM3 flag...
        atResults(nNumPatterns).nType = enuPatternType.enuPatternFormed
        atResults(nNumPatterns).bCPRM3 = True

        ' nNumPatterns is the index of the next free slot and must equal the array's length on
        ' entry.
        nNumPatterns = nNumPatterns + 1

    End Sub

    Default Public Overrides ReadOnly Property ParameterEditable(nIndex As Integer) As Boolean
        Get
            '   called by GUI to determine whether the parameter value can be changed...
            Dim sProcName As String = "ParameterEditable"
            Dim sStack As String = String.Empty

            Try

                ' Out-of-range indexes return False rather than throwing.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                    Exit Property
                End If

                ParameterEditable = mabParmIsEditable(nIndex)

                Exit Property
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
            End Try
        End Get

    End Property

    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sProcName As String = "CalculateSystemMeasurements"
        Dim sStack As String = String.Empty

        Try
            '   for this pattern, we are not using the pattern to derive a signal. The pattern
            '   is used in conjuction with a number of other patterns and indicators to derive
            '   the signal....therefore, do not return any measurements....
            CalculateSystemMeasurements = Nothing

            Exit Function
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UsesTerm As Boolean
        Get
            Dim sProcName As String = "UsesTerm"
            Dim sStack As String = String.Empty

            Try
                UsesTerm = False
                Exit Property
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
            End Try
        End Get
    End Property

End Class
