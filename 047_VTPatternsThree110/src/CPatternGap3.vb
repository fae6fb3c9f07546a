' Finds price gaps between neighbouring bars and sorts each one into breakaway, measured,
' exhaustion or common, based on the sign and run length of an MACD histogram at the bar before
' the gap. FindPatterns and FindAllPatterns run the same scan. For each bar they record the
' histogram direction and how many bars it has held, and they measure a gap at an offset bar. They
' compare that gap with a rolling average from MovingAverageGap and with fixed percent limits. A
' flagged gap goes to AddPattern, or, when it follows a flag in one of the three previous bars, to
' AddExhaustion. Both helpers fill the next array slot, and the caller counts that slot only when
' the helper returns True. Parameter slots are read by index throughout, so their order in the
' constructor must not change.
Imports ZenveLor

Public Class CPatternGap3
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' The parameter order set here fixes the slot numbers used everywhere: 0 gap type, 1 breakaway
    ''' run, 2 and 3 the measured run bounds, 4 gap offset, 5 average gap factor, 6 average window
    ''' length, 7 and 8 the minimum and maximum gap percent.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Gaps", "GAP3", "Price gaps between bars, classed as breakaway, measured, exhaustion or common gaps by the MACD histogram run before them.")
        ' Display index 0 is the bearish style and index 1 the bullish style; both plot methods
        ' pick index 1 for long patterns and index 0 for everything else.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Slot 0 holds an enuGapType value. AddPattern and AddExhaustion compare it as a number: 0
        ' allows every class, 1 breakaway only, 2 measured only, 3 exhaustion only, 4 common only.
        InitializeParameters(9, New String() {"Gap Type", "Breakaway Run", "Measured Run Minimum", "Measured Run Maximum", "Gap Offset", "Average Gap Factor", "Average Gap Length", "Minimum Gap Percent", "Maximum Gap Percent"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {enuGapType.All, 5, 2, 5, 1, 2, 20, 5, 100})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True}
        InitializeParameterEnum(0, GetType(enuGapType))
        ' AddPattern and AddExhaustion fill these three measurements in afMeasurements slots 0, 1
        ' and 2, in this order.
        InitializeSystemMeasurements(3, New String() {"Gap Type", "Gap Percent", "MACD Histogram"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub


    ''' <summary>
    ''' Holds one flag per parameter, all True as set in the constructor. NumUserParms and
    ''' ParameterEditable read it by parameter index, so its length must match the parameter count.
    ''' </summary>
    Public mabParmIsEditable() As Boolean

    ''' <summary>
    ''' These numeric values are what slot 0 stores. The gap type written to afMeasurements(0) uses
    ''' a different numbering: breakaway 0, measured 1, exhaustion 2, common 3.
    ''' </summary>
    Private Enum enuGapType
        All
        BreakawayOnly
        MeasuredOnly
        ExhaustionOnly
        CommonOnly
    End Enum

    Private mnNumUserEditable As Integer

    ''' <summary>
    ''' These are the descriptions PatternDescriptionFromCode returns for the one-letter codes B, M,
    ''' E and C.
    ''' </summary>
    Const BREAKAWAY As String = "Breakaway Gap"
    Const MEASURED As String = "Measured Gap"
    Const EXHAUSTION As String = "Exhaustion Gap"
    Const COMMON As String = "Common Gap"

    ''' <summary>
    ''' Slots 0 and 4 may be zero and every other slot must be above zero. For example, a gap offset
    ''' of 0 passes, but an average window (slot 6) of 0 fails. The error text is written only on
    ''' failure.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim ex_stack As String = String.Empty
        Try
            'horizontal
            If mafParamValue(0) >= 0 And mafParamValue(1) > 0 And mafParamValue(2) > 0 And mafParamValue(3) > 0 And _
                mafParamValue(4) >= 0 And mafParamValue(5) > 0 And mafParamValue(6) > 0 And mafParamValue(7) > 0 And mafParamValue(8) > 0 Then
                Return True
            Else
                sErrorDescription = "Not all parameters are set!"
                Return False
            End If
        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps the one-letter pattern code to its description. Any other code leaves sDesc unassigned,
    ''' so the function returns Nothing.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim ex_stack As String = String.Empty
        Try
            Dim sDesc As String
            Dim sRet As String
            sRet = sCode
            Select Case sRet
                Case "B"
                    sDesc = BREAKAWAY
                Case "M"
                    sDesc = MEASURED
                Case "E"
                    sDesc = EXHAUSTION
                Case "C"
                    sDesc = COMMON
            End Select
            Return sDesc
        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Dim ex_stack As String = String.Empty
        Try
            ' The order matches the gap type numbers stored in afMeasurements(0): B is 0, M is 1,
            ' E is 2, C is 3.
            Return New String() {"B", "M", "E", "C"}
        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim ex_stack As String = String.Empty
        Dim sCode As String
        Dim nStartRec As String
        Dim nLenASCII As String
        Dim nLenCode As String
        Try
            ' Splits a pattern key, such as the one modPatternUtils.AddResult returns inside
            ' AddPattern. Only the code part is returned; the other parsed pieces are dropped.
            modPatternUtils.ParseThePatternKey(sKey, nStartRec, sCode, nLenASCII, nLenCode)
            Return sCode
        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function


    ''' <summary>
    ''' Counts the True entries in mabParmIsEditable; with the array the constructor builds, that
    ''' gives 9.
    ''' </summary>
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim ex_stack As String = String.Empty
            Try
                Dim i As Integer
                Dim n As Integer
                Dim nCount As Integer
                n = 0
                For i = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(i) Then
                        nCount += 1
                    End If
                Next i
                Return nCount
            Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Scans bars nStartRec through nEndRec and returns one result record, with its three
    ''' measurements, for each accepted gap. The pattern data array is built alongside, but only the
    ''' results are returned.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, _
                                           ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
                                           ByVal atPrevResults() As ZenveLor.CPatternBase.TypePatternResult, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nEndRec As Integer) As ZenveLor.CPatternBase.TypePatternResult()
        Dim ex_stack As String = String.Empty
        Try
            Dim atPatternData() As ZenveLor.CPatternBase.TypePatternData
            Dim atResults() As ZenveLor.CPatternBase.TypePatternResult
            Dim nNumPatterns As Integer
            Dim aMACDHist() As Single
            Dim i As Integer
            Dim bErr As Boolean

            Dim afAvgGapUp() As Single
            Dim afAvgGapDown() As Single
            Dim aiDir() As ZenveLor.enuDirection
            Dim aiNum() As Integer
            Dim afGapUpPerc() As Single
            Dim afGapDownPerc() As Single
            Dim aHigh() As Single
            Dim aLow() As Single
            Dim abIsBreakawayMeasuredUp() As Boolean
            Dim abIsBreakawayMeasuredDown() As Boolean
            Dim lGapRec As Integer

            Dim oDPP As ZenveLor.COTDPBase = oDP
            ' With no data source or no bars this returns Nothing, whereas a scan that finds
            ' nothing ends with an empty array.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing

            ' The histogram is requested for nEndRec + 1 values, the same kind of count
            ' FindAllPatterns passes as NumRec, so it reaches bar nEndRec. If the library reports
            ' failure, the scan returns Nothing.
            If Not oIndicatorLib.indMACDHistogram(0, nEndRec + 1, oDP.ArrClose, 8, 24, 5, aMACDHist) Then
                Return Nothing
            End If

            ' These arrays are sized so index nEndRec is valid. Entries below the first scanned
            ' bar keep their defaults: a run count of 0 and flags of False.
            ReDim aiDir(nEndRec)
            ReDim aiNum(nEndRec)
            ReDim afGapUpPerc(nEndRec)
            ReDim afGapDownPerc(nEndRec)
            ReDim abIsBreakawayMeasuredUp(nEndRec)
            ReDim abIsBreakawayMeasuredDown(nEndRec)
            aHigh = oDP.ArrHigh
            aLow = oDP.ArrLow
            ' The average starts slot 4 + 1 bars early because each bar reads it at i - slot 4 -
            ' 1. For example, nStartRec 100 with offset 1 fills averages from bar 98;
            ' MovingAverageGap raises any start below slot 6 up to slot 6.
            Call MovingAverageGap(nStartRec - CInt(mafParamValue(4)) - 1, nEndRec, aHigh, aLow, afAvgGapUp, afAvgGapDown)
            ' This keeps every lookback index non-negative. At i = slot 6 + slot 4 + 1 the average
            ' is read at i - slot 4 - 1 = slot 6, the first slot MovingAverageGap fills, and
            ' ValidParameters keeps slot 6 above 0.
            ' Example: with window 10 and slot 4 = 2 the first bar is 13 and the average is read
            ' at 10.
            Dim firstRec As Integer = Math.Max(nStartRec, CInt(mafParamValue(6)) + CInt(mafParamValue(4)) + 1)
            For i = firstRec To nEndRec
                ' IIf picks the direction from the histogram sign: above zero is up, and zero or
                ' below counts as down.
                aiDir(i) = IIf(aMACDHist(i) > 0, enuDirection.enuDirectionUp, enuDirection.enuDirectionDown)
                If i > 0 Then
                    ' Counts bars since the direction last changed: 0 on the bar of a change, then
                    ' 1, 2 and so on. For example, histogram signs + + + - give counts 0, 1, 2, 0
                    ' when the first + follows a down bar. The entry before the first scanned bar
                    ' is never filled, so counting begins inside the scan.
                    aiNum(i) = aiNum(i - 1) + 1
                    If aiDir(i - 1) <> aiDir(i) Then
                        aiNum(i) = 0
                    End If
                End If
                'if there is no bar in between of gap bars
                If oDPP.ArrTBO(i) - oDPP.ArrTBO(i - 1) <= 1 Then
                    ' The gap is measured between bars k - 1 and k, where k = i - slot 4. Example
                    ' with offset 1 at i = 30: High(28) = 50 and Low(29) = 52 give (52 - 50) / 50
                    ' * 100 = 4. Overlapping bars give a negative value, and the result is capped
                    ' at 100.
                    afGapUpPerc(i) = Math.Min((aLow(i - CInt(mafParamValue(4))) - aHigh(i - CInt(mafParamValue(4)) - 1)) / aHigh(i - CInt(mafParamValue(4)) - 1) * 100, 100)
                    ' This mirrors the rising gap. Low(28) = 50 and High(29) = 48 give (50 - 48) /
                    ' 50 * 100 = 4, with the divisor taken from the earlier bar's low.
                    afGapDownPerc(i) = Math.Min((aLow(i - CInt(mafParamValue(4)) - 1) - aHigh(i - CInt(mafParamValue(4)))) / aLow(i - CInt(mafParamValue(4)) - 1) * 100, 100)

                    'Breakaway Gap
                    abIsBreakawayMeasuredUp(i) = (afGapUpPerc(i) > mafParamValue(5) * afAvgGapUp(i - CInt(mafParamValue(4)) - 1) Or _
                                                 afGapUpPerc(i) > mafParamValue(7)) And _
                                                 afGapUpPerc(i) <= mafParamValue(8)
                    ' A gap in either direction is flagged when it beats slot 5 times the average
                    ' at bar k - 1, or beats slot 7 outright, and is no more than slot 8. Example
                    ' with defaults: an average of 1.5 makes a 4 percent gap pass, since 4 > 2 *
                    ' 1.5, even though 4 is below 5.
                    abIsBreakawayMeasuredDown(i) = (afGapDownPerc(i) > mafParamValue(5) * afAvgGapDown(i - CInt(mafParamValue(4)) - 1) Or _
                                                 afGapDownPerc(i) > mafParamValue(7)) And _
                                                 afGapDownPerc(i) <= mafParamValue(8)

                    ' The order of the branches matters. A rising breakaway is tested first, then
                    ' a rising flag in the last three bars, and only then the falling cases. So a
                    ' falling flag on a bar that also follows a recent rising flag goes to the
                    ' rising exhaustion branch instead.
                    If abIsBreakawayMeasuredUp(i) Then
                        'Breakaway Gap
                        bErr = Not AddPattern(atPatternData, atResults, nNumPatterns, oDP, i, CPatternBase.enuSignalSign.enuLong, afGapUpPerc(i), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    ElseIf i > 2 AndAlso (abIsBreakawayMeasuredUp(i - 1) OrElse abIsBreakawayMeasuredUp(i - 2) OrElse abIsBreakawayMeasuredUp(i - 3)) Then
                        'Exhaustion Gap
                        If abIsBreakawayMeasuredUp(i - 1) Then lGapRec = i - 1
                        ' The three checks run from newest to oldest and the last match wins, so
                        ' lGapRec ends at the oldest flagged bar. For example, flags at i - 1 and
                        ' i - 3 give i - 3. The i > 2 guard keeps i - 3 at zero or above.
                        If abIsBreakawayMeasuredUp(i - 2) Then lGapRec = i - 2
                        If abIsBreakawayMeasuredUp(i - 3) Then lGapRec = i - 3

                        ' The gap percent passed in is the one at the earlier flagged bar lGapRec,
                        ' not at bar i. Bar i becomes the end of the pattern.
                        bErr = Not AddExhaustion(atPatternData, atResults, nNumPatterns, oDP, lGapRec, i, CPatternBase.enuSignalSign.enuLong, afGapUpPerc(lGapRec), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    ElseIf abIsBreakawayMeasuredDown(i) Then
                        'Breakaway Gap
                        bErr = Not AddPattern(atPatternData, atResults, nNumPatterns, oDP, i, CPatternBase.enuSignalSign.enuShort, afGapDownPerc(i), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    ElseIf i > 2 AndAlso (abIsBreakawayMeasuredDown(i - 1) OrElse abIsBreakawayMeasuredDown(i - 2) OrElse abIsBreakawayMeasuredDown(i - 3)) Then
                        'Exhaustion Gap
                        If abIsBreakawayMeasuredDown(i - 1) Then lGapRec = i - 1
                        If abIsBreakawayMeasuredDown(i - 2) Then lGapRec = i - 2
                        If abIsBreakawayMeasuredDown(i - 3) Then lGapRec = i - 3

                        ' This mirrors the rising exhaustion call, using the falling flags and the
                        ' falling gap percent of the flagged bar.
                        bErr = Not AddExhaustion(atPatternData, atResults, nNumPatterns, oDP, lGapRec, i, CPatternBase.enuSignalSign.enuShort, afGapDownPerc(lGapRec), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    End If
                End If
            Next i

            ' Trimming to the counted entries drops any slot left by a rejected last attempt. When
            ' nothing was counted, both arrays become empty.
            ReDim Preserve atPatternData(nNumPatterns - 1)
            ReDim Preserve atResults(nNumPatterns - 1)
            Return atResults

        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same scan as FindPatterns over every bar and returns pattern data only. The results
    ''' array is passed as Nothing, so the records AddPattern and AddExhaustion build there are not
    ''' returned.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As ZenveLor.CPatternBase.TypePatternData()
        Dim ex_stack As String = String.Empty
        Try
            Dim atPatternData() As ZenveLor.CPatternBase.TypePatternData
            Dim nNumPatterns As Integer
            Dim aMACDHist() As Single
            Dim i As Integer
            Dim bErr As Boolean
            Dim afAvgGapUp() As Single
            Dim afAvgGapDown() As Single
            Dim aiDir() As ZenveLor.enuDirection
            Dim aiNum() As Integer
            Dim afGapUpPerc() As Single
            Dim afGapDownPerc() As Single
            Dim aHigh() As Single
            Dim aLow() As Single
            Dim abIsBreakawayMeasuredUp() As Boolean
            Dim abIsBreakawayMeasuredDown() As Boolean
            Dim lGapRec As Integer

            Dim oDPP As ZenveLor.COTDPBase = oDP
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing

            ' The histogram covers all NumRec bars. If the library reports failure, the method
            ' returns Nothing.
            If Not oIndicatorLib.indMACDHistogram(0, oDP.NumRec, oDP.ArrClose, 8, 24, 5, aMACDHist) Then
                Return Nothing
            End If

            ' The arrays cover every bar of the series, from 0 to NumRec - 1.
            ReDim aiDir(oDP.NumRec - 1)
            ReDim aiNum(oDP.NumRec - 1)
            ReDim afGapUpPerc(oDP.NumRec - 1)
            ReDim afGapDownPerc(oDP.NumRec - 1)
            ReDim abIsBreakawayMeasuredUp(oDP.NumRec - 1)
            ReDim abIsBreakawayMeasuredDown(oDP.NumRec - 1)
            aHigh = oDP.ArrHigh
            aLow = oDP.ArrLow
            ' Averages are computed for the whole series. Entries below slot 6 stay 0, and the
            ' scan below never reads them.
            Call MovingAverageGap(0, oDP.NumRec - 1, aHigh, aLow, afAvgGapUp, afAvgGapDown)
            ' The start depends only on parameters: with the default window 20 and offset 1 the
            ' scan begins at bar 22, the first bar whose average lookup at i - slot 4 - 1 reaches
            ' a filled entry.
            For i = CInt(mafParamValue(6)) + CInt(mafParamValue(4)) + 1 To oDP.NumRec - 1
                aiDir(i) = IIf(aMACDHist(i) > 0, enuDirection.enuDirectionUp, enuDirection.enuDirectionDown)
                If i > 0 Then
                    aiNum(i) = aiNum(i - 1) + 1
                    If aiDir(i - 1) <> aiDir(i) Then
                        aiNum(i) = 0
                    End If
                End If
                'if there is no bar in between of gap bars
                If oDPP.ArrTBO(i) - oDPP.ArrTBO(i - 1) <= 1 Then
                    afGapUpPerc(i) = Math.Min((aLow(i - CInt(mafParamValue(4))) - aHigh(i - CInt(mafParamValue(4)) - 1)) / aHigh(i - CInt(mafParamValue(4)) - 1) * 100, 100)
                    afGapDownPerc(i) = Math.Min((aLow(i - CInt(mafParamValue(4)) - 1) - aHigh(i - CInt(mafParamValue(4)))) / aLow(i - CInt(mafParamValue(4)) - 1) * 100, 100)

                    'Breakaway Gap
                    abIsBreakawayMeasuredUp(i) = (afGapUpPerc(i) > mafParamValue(5) * afAvgGapUp(i - CInt(mafParamValue(4)) - 1) Or _
                                                 afGapUpPerc(i) > mafParamValue(7)) And _
                                                 afGapUpPerc(i) <= mafParamValue(8)
                    abIsBreakawayMeasuredDown(i) = (afGapDownPerc(i) > mafParamValue(5) * afAvgGapDown(i - CInt(mafParamValue(4)) - 1) Or _
                                                 afGapDownPerc(i) > mafParamValue(7)) And _
                                                 afGapDownPerc(i) <= mafParamValue(8)

                    If abIsBreakawayMeasuredUp(i) Then
                        'Breakaway Gap
                        bErr = Not Me.AddPattern(atPatternData, Nothing, nNumPatterns, oDP, i, CPatternBase.enuSignalSign.enuLong, afGapUpPerc(i), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    ElseIf i > 2 AndAlso (abIsBreakawayMeasuredUp(i - 1) OrElse abIsBreakawayMeasuredUp(i - 2) OrElse abIsBreakawayMeasuredUp(i - 3)) Then
                        'Exhaustion Gap
                        If abIsBreakawayMeasuredUp(i - 1) Then lGapRec = i - 1
                        If abIsBreakawayMeasuredUp(i - 2) Then lGapRec = i - 2
                        If abIsBreakawayMeasuredUp(i - 3) Then lGapRec = i - 3

                        bErr = Not AddExhaustion(atPatternData, Nothing, nNumPatterns, oDP, lGapRec, i, CPatternBase.enuSignalSign.enuLong, afGapUpPerc(lGapRec), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    ElseIf abIsBreakawayMeasuredDown(i) Then
                        'Breakaway Gap
                        bErr = Not Me.AddPattern(atPatternData, Nothing, nNumPatterns, oDP, i, CPatternBase.enuSignalSign.enuShort, afGapDownPerc(i), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    ElseIf i > 2 AndAlso (abIsBreakawayMeasuredDown(i - 1) OrElse abIsBreakawayMeasuredDown(i - 2) OrElse abIsBreakawayMeasuredDown(i - 3)) Then
                        'Exhaustion Gap
                        If abIsBreakawayMeasuredDown(i - 1) Then lGapRec = i - 1
                        If abIsBreakawayMeasuredDown(i - 2) Then lGapRec = i - 2
                        If abIsBreakawayMeasuredDown(i - 3) Then lGapRec = i - 3

                        bErr = Not AddExhaustion(atPatternData, Nothing, nNumPatterns, oDP, lGapRec, i, CPatternBase.enuSignalSign.enuShort, afGapDownPerc(lGapRec), aMACDHist, aiDir, aiNum)
                        If Not bErr Then
                            nNumPatterns += 1
                        End If
                    End If

                End If
            Next i

            ' Trims the trailing slot of a rejected attempt. When nothing was counted, the array
            ' becomes empty.
            ReDim Preserve atPatternData(nNumPatterns - 1)
            Return atPatternData

        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function


    ''' <summary>
    ''' Reruns FindAllPatterns with the current parameters and draws one rectangle per pattern, from
    ''' its start bar to its end bar, bounded by the price extremes in that span.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim ex_stack As String = String.Empty
        Try
            Dim atPatternData() As ZenveLor.CPatternBase.TypePatternData
            Dim i As Integer
            Dim iColor As Integer
            Dim nExtRec As Integer
            Dim nExtRecL As Integer
            Dim fExtH As Single
            Dim fExtL As Single

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return
            atPatternData = Me.FindAllPatterns(oDP, oIndicatorLib)
            If atPatternData Is Nothing OrElse atPatternData.Length = 0 Then Return

            For i = 0 To atPatternData.Length - 1
                ' Long patterns take display index 1 (bullish); short patterns take index 0
                ' (bearish).
                iColor = IIf(atPatternData(i).nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
                ' GetExtremes fills the lowest and highest prices between the two bars. The bar
                ' indexes it also returns are not used here.
                Call GetExtremes(oDP, atPatternData(i).nStartRec, atPatternData(i).nEndRec, fExtL, fExtH, nExtRecL, nExtRec)
                oPlot.PlotPriceEngulfRect(atPatternData(i).nStartRec, atPatternData(i).nEndRec, fExtH, fExtL, Me.manLineColor(iColor), Me.manLineStyle(iColor), Me.manLineWidth(iColor))
            Next i
        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one stored result over the given bar range without rerunning detection. The colour
    ''' comes from the result's direction.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal tResult As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim ex_stack As String = String.Empty
        Try
            Dim iColor As Integer
            Dim nExtRec As Integer
            Dim nExtRecL As Integer
            Dim fExtH As Single
            Dim fExtL As Single

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return
            iColor = IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
            Call GetExtremes(oDP, nStartRec, nEndRec, fExtL, fExtH, nExtRecL, nExtRec)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fExtH, fExtL, Me.manLineColor(iColor), Me.manLineStyle(iColor), Me.manLineWidth(iColor))
        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Grows both arrays to nNumPatterns + 1 entries, fills the new last slot, and classifies the
    ''' gap. It returns True only when a class allowed by slot 0 matched. The caller must pass its
    ''' current count and add one on True.
    ''' </summary>
    Private Function AddPattern(ByRef atPatternData() As ZenveLor.CPatternBase.TypePatternData, _
                                ByRef atResults() As ZenveLor.CPatternBase.TypePatternResult, _
                                ByVal nNumPatterns As Integer, _
                                ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal nBrokeRec As Integer, _
                                ByVal nDirection As ZenveLor.CPatternBase.enuSignalSign, _
                                ByVal fGap As Single, _
                                ByVal afMACDHist() As Single, _
                                ByVal anDir() As ZenveLor.enuDirection, _
                                ByVal anNumBars() As Integer) As Boolean

        Dim bErr As Boolean
        Dim sCode As String
        Dim iMin As Integer

        ReDim Preserve atPatternData(nNumPatterns)
        ReDim Preserve atResults(nNumPatterns)
        ' Each result gets its own measurements array, sized by the base class measurement count.
        ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements - 1)
        With atPatternData(nNumPatterns)
            ' The pattern starts at the bar before the gap pair and ends at the scanned bar. For
            ' example, offset 1 at i = 30 gives start 28, a gap between 28 and 29, and end 30.
            .nStartRec = nBrokeRec - CInt(mafParamValue(4)) - 1
            .dStartDate = oDP.Date(.nStartRec)
            .nEndRec = nBrokeRec
            .dEndDate = oDP.Date(nBrokeRec)
            .nTerm = enuTerm.enuTermShort

            If nDirection = CPatternBase.enuSignalSign.enuLong Then
                ' A rising breakaway needs the histogram at the start bar to have been zero or
                ' below for at least slot 1 bars, and High(i) to be at least High(k). For example,
                ' with the default 5, a run count of 6 qualifies.
                If anDir(.nStartRec) = enuDirection.enuDirectionDown And anNumBars(.nStartRec) >= mafParamValue(1) And oDP.High(nBrokeRec) >= oDP.High(nBrokeRec - CInt(mafParamValue(4))) Then
                    'Breakaway gap
                    If CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 1 Then
                        .sPatternCode = "B"
                        atResults(nNumPatterns).afMeasurements(0) = 0
                        ' The first slope digit is the run length beyond the required minimum,
                        ' capped at 9. For example, a run of 8 with slot 1 at 5 gives "3".
                        iMin = anNumBars(.nStartRec) - CInt(mafParamValue(1))
                        .sSlopeCode = CStr(Math.Min(iMin, 9))
                        .nDirection = CPatternBase.enuSignalSign.enuLong
                        bErr = True
                    End If
                ElseIf anDir(.nStartRec) = enuDirection.enuDirectionUp And _
                    anNumBars(.nStartRec) >= mafParamValue(2) And _
                    anNumBars(.nStartRec) < mafParamValue(3) And _
                    oDP.High(nBrokeRec) >= oDP.High(nBrokeRec - CInt(mafParamValue(4))) Then
                    'Measured Gap
                    If CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 2 Then
                        .sPatternCode = "M"
                        atResults(nNumPatterns).afMeasurements(0) = 1
                        ' A measured gap needs an up run of at least slot 2 bars and fewer than
                        ' slot 3 bars. With defaults 2 and 5 the run is 2 to 4, so this digit is 0
                        ' to 2.
                        iMin = anNumBars(.nStartRec) - CInt(mafParamValue(2))
                        .sSlopeCode = CStr(Math.Min(iMin, 9))
                        .nDirection = CPatternBase.enuSignalSign.enuLong
                        bErr = True
                    End If
                Else
                    'Common gap
                    If CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 4 Then
                        .sPatternCode = "C"
                        atResults(nNumPatterns).afMeasurements(0) = 3
                        .nDirection = CPatternBase.enuSignalSign.enuLong
                        ' The common class catches every other case, including a failed high
                        ' check. Its first digit is the raw run length capped at 9.
                        .sSlopeCode = CStr(Math.Min(anNumBars(.nStartRec), 9))
                        bErr = True
                    End If
                End If
            Else
                ' The falling side mirrors the rising one: it needs an up run before the gap and
                ' Low(i) at or below Low(k).
                If anDir(.nStartRec) = enuDirection.enuDirectionUp And anNumBars(.nStartRec) >= mafParamValue(1) And oDP.Low(nBrokeRec) <= oDP.Low(nBrokeRec - CInt(mafParamValue(4))) Then
                    'Breakaway gap
                    If CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 1 Then
                        .sPatternCode = "B"
                        atResults(nNumPatterns).afMeasurements(0) = 0
                        iMin = anNumBars(.nStartRec) - CInt(mafParamValue(1))
                        .sSlopeCode = CStr(Math.Min(iMin, 9))
                        .nDirection = CPatternBase.enuSignalSign.enuShort
                        bErr = True
                    End If
                ElseIf anDir(.nStartRec) = enuDirection.enuDirectionDown And _
                    anNumBars(.nStartRec) >= mafParamValue(2) And _
                    anNumBars(.nStartRec) < mafParamValue(3) And _
                    oDP.Low(nBrokeRec) <= oDP.Low(nBrokeRec - CInt(mafParamValue(4))) Then
                    'Measured Gap
                    If CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 2 Then
                        .sPatternCode = "M"
                        atResults(nNumPatterns).afMeasurements(0) = 1
                        iMin = anNumBars(.nStartRec) - CInt(mafParamValue(2))
                        .sSlopeCode = CStr(Math.Min(iMin, 9))
                        .nDirection = CPatternBase.enuSignalSign.enuShort
                        bErr = True
                    End If
                Else
                    'Common gap
                    If CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 4 Then
                        .sPatternCode = "C"
                        atResults(nNumPatterns).afMeasurements(0) = 3
                        .nDirection = CPatternBase.enuSignalSign.enuShort
                        .sSlopeCode = CStr(Math.Min(anNumBars(.nStartRec), 9))
                        bErr = True
                    End If
                End If
            End If

            ' The second slope digit is the gap percent doubled, rounded by CInt and capped at 9.
            ' For example, 4 percent gives 8 and 4.7 gives 9. CInt rounds halves to even, so 1.25
            ' percent gives 2.
            .sSlopeCode = .sSlopeCode & CStr(Math.Min(CInt(fGap * 2), 9))
            atResults(nNumPatterns).afMeasurements(1) = fGap
            ' The time code is the start bar's histogram times 10, clamped to -9..9 and rounded.
            ' For example, 0.34 gives "3" and -1.5 gives "-9".
            .sTimeCode = CStr(CInt(Math.Min(Math.Max(afMACDHist(.nStartRec) * 10, -9), 9)))
            atResults(nNumPatterns).afMeasurements(2) = afMACDHist(.nStartRec)
            ' These fields are written even when the gap was rejected. The caller then reuses or
            ' trims that slot.
            .nType = CPatternBase.enuPatternType.enuPatternFormed
            If bErr Then
                ' AddResult returns the new pattern key. The description is rebuilt from that key
                ' by parsing out the one-letter code and looking it up.
                sCode = modPatternUtils.AddResult(atPatternData, nNumPatterns, atResults, True)
                atResults(nNumPatterns).sDescription = Me.PatternDescriptionFromCode(Me.GetPatternCodeFromKey(sCode))
                atResults(nNumPatterns).sPatternName = Me.msName
            End If
        End With
        Return bErr
    End Function

    ''' <summary>
    ''' Records an exhaustion when a flagged gap at nGapRec, one to three bars back, is followed at
    ''' nBrokeRec by a close back inside the gap. The span runs from the bar before the earlier gap
    ''' to nBrokeRec, and the recorded direction is opposite to the gap.
    ''' </summary>
    Private Function AddExhaustion(ByRef atPatternData() As ZenveLor.CPatternBase.TypePatternData, _
                                   ByRef atResults() As ZenveLor.CPatternBase.TypePatternResult, _
                                   ByVal nNumPatterns As Integer, _
                                ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal nGapRec As Integer, _
                                ByVal nBrokeRec As Integer, _
                                ByVal nDirection As ZenveLor.CPatternBase.enuSignalSign, _
                                ByVal fGap As Single, _
                                ByVal afMACDHist() As Single, _
                                ByVal anDir() As ZenveLor.enuDirection, _
                                ByVal anNumBars() As Integer) As Boolean
        Dim bErr As Boolean
        Dim sCode As String
        Dim iMin As Integer

        ReDim Preserve atPatternData(nNumPatterns)
        ReDim Preserve atResults(nNumPatterns)
        ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements - 1)
        With atPatternData(nNumPatterns)
            .nStartRec = nGapRec - CInt(mafParamValue(4)) - 1
            .dStartDate = oDP.Date(.nStartRec)
            .nEndRec = nBrokeRec
            .dEndDate = oDP.Date(nBrokeRec)
            .nTerm = enuTerm.enuTermShort

            Select Case nDirection
                Case CPatternBase.enuSignalSign.enuLong
                    ' This needs an up run of at least slot 3 bars at the start bar, which is too
                    ' long to count as measured. With the default 5, a run count of 5 or more
                    ' qualifies.
                    If anDir(.nStartRec) = enuDirection.enuDirectionUp And anNumBars(.nStartRec) >= mafParamValue(3) Then
                        'Exaustion gap
                        If (CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 3) AndAlso oDP.Close(nBrokeRec) < (oDP.Low(.nStartRec + 1) + oDP.High(.nStartRec)) / 2 Then
                            ' The close must be below the midpoint of Low(.nStartRec + 1) and
                            ' High(.nStartRec), the two gap bars. Example: with 52 and 50 the
                            ' close must be under 51.
                            .sPatternCode = "E"
                            atResults(nNumPatterns).afMeasurements(0) = 2
                            ' The first slope digit is the run length beyond slot 3, capped at 9.
                            iMin = anNumBars(.nStartRec) - CInt(mafParamValue(3))
                            .sSlopeCode = CStr(Math.Min(iMin, 9))
                            ' A rising gap that fails is recorded as a short signal; the falling
                            ' case below records long.
                            .nDirection = CPatternBase.enuSignalSign.enuShort
                            bErr = True
                        End If
                    End If

                Case CPatternBase.enuSignalSign.enuShort
                    ' This mirrors the up case: the close must be above the midpoint of
                    ' High(.nStartRec + 1) and Low(.nStartRec).
                    If anDir(.nStartRec) = enuDirection.enuDirectionDown And anNumBars(.nStartRec) >= mafParamValue(3) Then
                        'Exaustion gap
                        If (CInt(mafParamValue(0)) = 0 Or CInt(mafParamValue(0)) = 3) AndAlso oDP.Close(nBrokeRec) > (oDP.High(.nStartRec + 1) + oDP.Low(.nStartRec)) / 2 Then
                            .sPatternCode = "E"
                            atResults(nNumPatterns).afMeasurements(0) = 2
                            iMin = anNumBars(.nStartRec) - CInt(mafParamValue(3))
                            .sSlopeCode = CStr(Math.Min(iMin, 9))
                            .nDirection = CPatternBase.enuSignalSign.enuLong
                            bErr = True
                        End If
                    End If
            End Select


            ' The code tail and measurements follow the same rules as in AddPattern, using the gap
            ' percent of the earlier flagged bar.
            .sSlopeCode = .sSlopeCode & CStr(Math.Min(CInt(fGap * 2), 9))
            atResults(nNumPatterns).afMeasurements(1) = fGap
            .sTimeCode = CStr(CInt(Math.Min(Math.Max(afMACDHist(.nStartRec) * 10, -9), 9)))
            atResults(nNumPatterns).afMeasurements(2) = afMACDHist(.nStartRec)
            .nType = CPatternBase.enuPatternType.enuPatternFormed
            If bErr Then
                sCode = modPatternUtils.AddResult(atPatternData, nNumPatterns, atResults, True)
                atResults(nNumPatterns).sDescription = Me.PatternDescriptionFromCode(Me.GetPatternCodeFromKey(sCode))
                atResults(nNumPatterns).sPatternName = Me.msName
            End If
        End With
        Return bErr
    End Function

    ''' <summary>
    ''' For each bar i from max(slot 6, nStartRec) to nEndRec, averages the positive rising and
    ''' falling gap percents over the slot 6 neighbouring pairs that end at i. Both output arrays
    ''' are replaced, and entries before the start stay 0.
    ''' </summary>
    Private Sub MovingAverageGap(ByVal nStartRec As Integer, _
                                 ByVal nEndRec As Integer, _
                                 ByVal afHigh() As Single, _
                                 ByVal afLow() As Single, _
                                 ByRef afAvgGapUp() As Single, _
                                 ByRef afAvgGapDown() As Single)
        Dim j As Integer
        Dim i As Integer
        Dim fSum As Single
        Dim fSumL As Single
        Dim fGapUpPerc As Single
        Dim fGapDownPerc As Single
        Dim iCount As Integer
        Dim iCountL As Integer

        ReDim afAvgGapUp(nEndRec)
        ReDim afAvgGapDown(nEndRec)

        ' Starting at slot 6 or later keeps j - 1 at zero or above in the inner loop.
        For i = Math.Max(CInt(mafParamValue(6)), nStartRec) To nEndRec
            fSum = 0
            fSumL = 0
            iCount = 0
            iCountL = 0
            ' The window covers pairs (j - 1, j). For example, slot 6 = 20 at i = 20 covers pairs
            ' (0, 1) through (19, 20).
            For j = i - CInt(mafParamValue(6)) + 1 To i
                If afHigh(j - 1) > 0 Then
                    ' This value is the rising gap measure, the same formula as afGapUpPerc in the
                    ' scans, and it feeds afAvgGapUp through fSum.
                    fGapDownPerc = ((afLow(j) - afHigh(j - 1)) / afHigh(j - 1)) * 100
                End If
                If afLow(j - 1) > 0 Then
                    ' This value is the falling gap measure, the same formula as afGapDownPerc in
                    ' the scans, and it feeds afAvgGapDown through fSumL.
                    fGapUpPerc = ((afLow(j - 1) - afHigh(j)) / afLow(j - 1)) * 100
                End If

                If fGapDownPerc > 0 Then
                    fSum = fSum + fGapDownPerc
                    iCount = iCount + 1
                End If
                If fGapUpPerc > 0 Then
                    fSumL = fSumL + fGapUpPerc
                    iCountL = iCountL + 1
                End If
            Next j
            ' Each average divides by the number of positive gaps, not by the window length. For
            ' example, gaps of 1, 2 and 3 in a 20-bar window average 2. With no gaps the entry
            ' stays 0, and then any positive gap beats factor times the average in the scans.
            If iCount > 0 Then afAvgGapUp(i) = fSum / iCount
            If iCountL > 0 Then afAvgGapDown(i) = fSumL / iCountL
        Next i
    End Sub

    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim ex_stack As String = String.Empty
            Try
                ' Any index outside the flag array reports not editable instead of raising an
                ' error.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then Return False
                Return mabParmIsEditable(nIndex)
            Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
            End Try
        End Get
    End Property

    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                                          ByVal oDP As ZenveLor.CNSDPBase, _
                                                          ByVal oSignals As ZenveLor.CSignalsBase, _
                                                          ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                          ByVal nIndex As Integer) As Single()
        Dim ex_stack As String = String.Empty
        Try
            ' Returns Nothing for any input. This pattern's measurements are stored by AddPattern
            ' and AddExhaustion when each pattern is found.
            Return Nothing

        Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Dim ex_stack As String = String.Empty
            Try
                ' Returns False, although AddPattern and AddExhaustion still stamp every pattern
                ' as short term.
                Return False

            Catch e As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, ex_stack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ex_stack, False)
            End Try
        End Get
    End Property
End Class
