' Detects saucer-bottom patterns in a price series and draws them on a plot. FindLastPPs keeps a
' rolling window of the last four short-term valleys, their peaks, and one long-term peak as each
' record is visited in order. FindPatterns and FindAllPatterns call it for every record, test the
' window and the close with Saucer, and pass each hit to AddPattern, which filters by length and
' spacing and fills the pattern and result arrays. The four values in mafParamValue (spacing, rim
' factor, minimum and maximum length) drive those tests. The plot methods either redraw every
' pattern found or replay the window up to one breakout record to draw its outline.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor
''' <summary>
''' mafParamValue, manLineColor, manLineStyle, manLineWidth and msName are not declared here, so
''' they come from CPatternBase.
''' </summary>
Public Class CPatternSaucer
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Saucers", "SAU", "Saucer bottoms: four short-term valleys rising out of a long-term low, broken upward past the rim.")
        InitializeDisplaySettings(1, New String() {"Saucer"}, New Color() {Color.Green})
        ' The parameter order fixes the indexes used elsewhere: 0 is the spacing test and 2 and 3
        ' the length bounds in AddPattern, and 1 is the rim factor in Saucer. The defaults are 10
        ' bars, 0.5, 10 bars and 100 bars.
        InitializeParameters(4, New String() {"Minimum Bars Between", "Rim Height Factor", "Minimum Length", "Maximum Length"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {10, 0.5, 10, 100})
        ' One flag per parameter, in the same order; all four are editable, so NumUserParms
        ' returns 4.
        mabParmIsEditable = New Boolean() {True, True, True, True}
        ' Three measurements, written in AddPattern as afMeasurements 0 to 2: bar length, the
        ' slope figure and the rim ratio.
        InitializeSystemMeasurements(3, New String() {"Length", "Slope", "Time"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' Read by NumUserParms and ParameterEditable; it is set only in the constructor, so its length
    ''' must match the parameter count.
    ''' </summary>
    Public mabParmIsEditable() As Boolean

    Private mnNumUserEditable As Integer

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        '************************************************************************************
        'Purpose: Indicates whether all the parameters are set
        'Inputs:  none
        'Returns: True if the parameters have been set
        Dim sNatErrorDescription As String = String.Empty
        ' Exceptions are caught only when FilterNativeException accepts them; after logging, the
        ' function returns its default of False. The same guard wraps the other public members.
        Try
            ' Every parameter must be strictly positive, so a zero or negative value in any of the
            ' four fails. And does not short-circuit, so all four are read and mafParamValue needs
            ' at least four entries.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 And mafParamValue(2) > 0 And mafParamValue(3) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Function

    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            '**********************************************************************************************************
            'Purpose:   Return the name for the pattern
            'Inputs:    Abbreviated name or 2-digit code
            'Returns:   Pattern short name
            'Modifies:  Nothing
            Dim sNatErrorDescription As String = String.Empty
            Try
                ' The same name is returned whatever key is passed.
                PatternDescription = "Saucer"
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
                'Log it and inform the user about program error
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
            End Try
        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNatErrorDescription As String = String.Empty
        Try
            PatternDescriptionFromCode = "Dummy Description"
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        '**********************************************************************************************************
        'Purpose:   Return all pattern codes that this pattern handles
        'Inputs:
        'Returns:   String array containing all the pattern codes
        'Modifies:  Nothing
        Dim sNatErrorDescription As String = String.Empty
        Try
            ' A single catch-all code, so this pattern has no sub-codes.
            GetAllPatternCodes = {"All"}
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        '**********************************************************************************************************
        'Purpose:   Return the pattern code
        'Inputs:    sKey - can be pattern code (sectioin plus key) or pattern dictionary key (pattern name)
        'Returns:   pattern code
        'Modifies:  Nothing
        Dim sNatErrorDescription As String = String.Empty
        Try
            ' The key comes back unchanged, so names and codes are treated alike.
            GetPatternCodeFromKey = sKey
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Function

    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sNatErrorDescription As String = String.Empty
            Dim i As Integer

            Try
                ' Counts the True flags, starting from the property's implicit default of 0; with
                ' the constructor's array the result is 4.
                For i = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(i) Then
                        NumUserParms = NumUserParms + 1
                    End If
                Next
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
                'Log it and inform the user about program error
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scanning starts up to 250 records before nStartRec, so FindLastPPs has already seen earlier
    ''' pivots by then. The loop runs to the last record, and only the result array is returned.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sNatErrorDescription As String = String.Empty
        Dim afPHash() As Single

        Dim anZZP() As Integer
        Dim anZZV() As Integer
        Dim anZZPLong() As Integer
        Dim anZZVLong() As Integer

        Dim lVRec As Integer
        Dim sPeak As Single
        Dim sVal As Single
        Dim dlongVolume As Single
        Dim tTempResults() As TypePatternResult
        Dim dHammerRatio As Single
        Dim dHammerSlope As Single
        Dim tTempData() As TypePatternData
        Dim nPatternCount As Integer

        Dim fP1 As Single
        Dim fP2 As Single
        Dim fP3 As Single
        Dim fP4 As Single
        Dim fV1 As Single
        Dim fV2 As Single
        Dim fV3 As Single
        Dim fV4 As Single
        Dim fVLong As Single
        Dim nP1 As Integer
        Dim nV1 As Integer
        Dim nV2 As Integer
        Dim nV3 As Integer
        Dim nV4 As Integer

        Dim oOTDP As COTDPBase
        Dim oCalc As CCalculationsBase
        Dim x As Integer

        Try
            ReDim afPHash(0)
            afPHash(0) = 0

            oOTDP = oDP
            ' Missing or empty data returns Nothing, not an empty array.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing : Exit Function
            End If

            With CType(oDP, COTDPBase)
                ' Short-term pivots come back as per-record arrays. FindLastPPs reads their
                ' entries as the record indexes of the latest peak (0) and valley (1).
                oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermShort, afPHash)
                anZZP = oCalc.ArrayIntegerData(0)
                anZZV = oCalc.ArrayIntegerData(1)

                ' Long-term pivots use the same layout; FindLastPPs treats -1 as no long-term
                ' pivot yet.
                oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermLong, afPHash)
                anZZPLong = oCalc.ArrayIntegerData(0)
                anZZVLong = oCalc.ArrayIntegerData(1)


                ' A start of at least 5 keeps lVRec - 5 in ArrTBO and n - 1 in FindLastPPs within
                ' range.
                For lVRec = System.Math.Max(5, nStartRec - 250) To oDP.NumRec - 1
                    ' Keeps the fourth valley from before this record. If FindLastPPs leaves fV4
                    ' unchanged, the comparison passed to AddPattern is True, which marks a
                    ' breakout on the same pivots as an earlier record.
                    dlongVolume = fV4
                    FindLastPPs(fVLong, fP1, fP2, fP3, fP4, fV1, fV2, fV3, fV4, nP1, nV1, nV2, nV3, nV4, lVRec, anZZP, anZZV, anZZPLong, anZZVLong, oDP)
                    ' fV4 stays 0 until four valleys have been collected, so records before that
                    ' are skipped.
                    If fV4 <> 0 Then
                        ' The rim is the highest of the three inner peaks; P1, the long-term peak,
                        ' is left out.
                        sPeak = System.Math.Max(fP2, fP3)
                        sPeak = System.Math.Max(sPeak, fP4)

                        sVal = System.Math.Min(fV1, fV2)
                        sVal = System.Math.Min(sVal, fV3)
                        sVal = System.Math.Min(sVal, fV4)

                        ' And does not short-circuit, so Saucer runs even when the first test
                        ' fails. The ArrTBO value may rise by at most 5 across the last five
                        ' records.
                        If (oOTDP.ArrTBO(lVRec) - oOTDP.ArrTBO(lVRec - 5) <= 5) And _
                           Saucer(fVLong, sVal, sPeak, fP1, fP2, fP3, fP4, fV1, fV2, fV3, fV4, oDP.Close(lVRec)) Then

                            If fV3 <> fV2 Then
                                ' The outer drops, V1 over V2 and V4 over V3, divided by twice the
                                ' gap between the middle valleys. For example, V1 12, V2 10, V3
                                ' 10.5 and V4 11 give (2 + 0.5) / (0.5 * 2) = 2.5. Equal middle
                                ' valleys would divide by zero, so 1000 is used instead.
                                dHammerSlope = (fV1 - fV2 + fV4 - fV3) / (System.Math.Abs(fV3 - fV2) * 2)
                            Else
                                dHammerSlope = 1000
                            End If
                            If sPeak <> sVal Then
                                ' The height of the long-term peak above the floor, in units of
                                ' rim height. For example, P1 14, floor 10 and rim 12 give 4 / 2 =
                                ' 2. A flat window uses 1000.
                                dHammerRatio = (fP1 - sVal) / (sPeak - sVal)
                            Else
                                dHammerRatio = 1000
                            End If
                            ' The pattern spans from the first valley nV1 to this breakout record.
                            ' The count grows only when AddPattern accepts, so a rejected slot is
                            ' overwritten by the next candidate.
                            If AddPattern(tTempData, nPatternCount, oDP, lVRec, nV1, dHammerSlope, dHammerRatio, tTempResults, dlongVolume = fV4) Then
                                nPatternCount += 1
                            End If
                        End If
                    End If
                Next
            End With

            ' Trims the trailing slot left by a rejected candidate; with no hits, -1 gives a
            ' zero-length array.
            ReDim Preserve tTempData(nPatternCount - 1)
            ReDim Preserve tTempResults(nPatternCount - 1)
            FindPatterns = tTempResults
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same test as FindPatterns over every record from 5 and returns the pattern data
    ''' only; Nothing is passed where FindPatterns passes its result array.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As CPatternBase.TypePatternData()
        Dim sNatErrorDescription As String = String.Empty
        Dim afPHash() As Single
        Dim anZZP() As Integer
        Dim anZZV() As Integer
        Dim anZZPLong() As Integer
        Dim anZZVLong() As Integer

        Dim lVRec As Integer
        Dim sPeak As Single
        Dim sVal As Single
        Dim dLongVolume As Single
        Dim tTempData() As TypePatternData
        Dim nPatternCount As Integer
        Dim dHammerRatio As Single
        Dim dHammerSlope As Single
        Dim fP1 As Single
        Dim fP2 As Single
        Dim fP3 As Single
        Dim fP4 As Single
        Dim fV1 As Single
        Dim fV2 As Single
        Dim fV3 As Single
        Dim fV4 As Single
        Dim fVLong As Single

        Dim nP1 As Integer
        Dim nV1 As Integer
        Dim nV2 As Integer
        Dim nV3 As Integer
        Dim nV4 As Integer

        Dim oOTDP As COTDPBase
        Dim oCalc As CCalculationsBase
        Dim x As Integer

        Try
            ReDim afPHash(0)
            afPHash(0) = 0

            oOTDP = oDP
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindAllPatterns = Nothing : Exit Function
            End If

            With CType(oDP, COTDPBase)
                oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermShort, afPHash)
                anZZP = oCalc.ArrayIntegerData(0)
                anZZV = oCalc.ArrayIntegerData(1)
                oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermLong, afPHash)
                anZZPLong = oCalc.ArrayIntegerData(0)
                anZZVLong = oCalc.ArrayIntegerData(1)

                ' Record 5 is the lowest start that keeps lVRec - 5 and n - 1 in range.
                For lVRec = 5 To oDP.NumRec - 1
                    dLongVolume = fV4
                    FindLastPPs(fVLong, fP1, fP2, fP3, fP4, fV1, fV2, fV3, fV4, nP1, nV1, nV2, nV3, nV4, lVRec, anZZP, anZZV, anZZPLong, anZZVLong, oDP)
                    If fV4 <> 0 Then
                        sPeak = System.Math.Max(fP2, fP3)
                        sPeak = System.Math.Max(sPeak, fP4)

                        sVal = System.Math.Min(fV1, fV2)
                        sVal = System.Math.Min(sVal, fV3)
                        sVal = System.Math.Min(sVal, fV4)


                        If (oOTDP.ArrTBO(lVRec) - oOTDP.ArrTBO(lVRec - 5) <= 5) And _
                           Saucer(fVLong, sVal, sPeak, fP1, fP2, fP3, fP4, fV1, fV2, fV3, fV4, oDP.Close(lVRec)) Then

                            If fV3 <> fV2 Then
                                dHammerSlope = (fV1 - fV2 + fV4 - fV3) / (System.Math.Abs(fV3 - fV2) * 2)
                            Else
                                dHammerSlope = 1000
                            End If
                            If sPeak <> sVal Then
                                dHammerRatio = (fP1 - sVal) / (sPeak - sVal)
                            Else
                                dHammerRatio = 1000
                            End If
                            If AddPattern(tTempData, nPatternCount, oDP, lVRec, nV1, dHammerSlope, dHammerRatio, Nothing, dLongVolume = fV4) Then
                                nPatternCount += 1
                            End If
                        End If
                    End If
                Next
            End With

            ' Drops any unused trailing slot, leaving exactly nPatternCount entries.
            ReDim Preserve tTempData(nPatternCount - 1)
            FindAllPatterns = tTempData

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Reruns the full scan and draws one three-point line per pattern, through the lows at its
    ''' start, middle and end records.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNatErrorDescription As String = String.Empty
        Dim anXCoord() As Integer
        Dim afYCoord() As Single
        Dim ptPatterns() As CPatternBase.TypePatternData
        Dim sPrice2 As Single
        Dim sPrice1 As Single
        Dim nMaxIndex1 As Integer
        Dim nMaxIndex2 As Integer
        Dim i As Integer

        Try
            If (oDP Is Nothing) OrElse (oDP.NumRec = 0) Then Exit Sub

            ptPatterns = FindAllPatterns(oDP, oIndicatorLib)
            ' No patterns means nothing is drawn.
            If (ptPatterns Is Nothing) OrElse (ptPatterns.Length = 0) Then Exit Sub

            For i = 0 To ptPatterns.Length - 1
                With ptPatterns(i)
                    GetExtremes(oDP, .nStartRec, .nEndRec, sPrice2, sPrice1, nMaxIndex2, nMaxIndex1)
                    ReDim anXCoord(2)
                    anXCoord(0) = .nStartRec
                    ' The midpoint is a floating division, and CInt rounds half to even, so
                    ' records 10 and 15 give 12. The Low index below rounds the same way, which
                    ' keeps the point on the line.
                    anXCoord(1) = CInt((.nStartRec + .nEndRec) / 2)
                    anXCoord(2) = .nEndRec
                    ReDim afYCoord(2)
                    afYCoord(0) = oDP.Low(.nStartRec)
                    afYCoord(1) = oDP.Low((.nStartRec + .nEndRec) / 2)
                    afYCoord(2) = oDP.Low(.nEndRec)
                    oPlot.PlotPricePolyLine(anXCoord, afYCoord, 3, manLineColor(0), manLineStyle(0), manLineWidth(0))
                End With
            Next i
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the outline of one saucer whose breakout is at nEndRec, by rebuilding the valley
    ''' window up to that record and joining the four valleys and the last two bars.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNatErrorDescription As String = String.Empty
        Dim afPHash() As Single
        Dim anZZP() As Integer
        Dim anZZV() As Integer
        Dim anZZPLong() As Integer
        Dim anZZVLong() As Integer
        Dim anXCoord() As Integer
        Dim afYCoord() As Single
        Dim i As Integer
        Dim fP1 As Single
        Dim fP2 As Single
        Dim fP3 As Single
        Dim fP4 As Single
        Dim fV1 As Single
        Dim fV2 As Single
        Dim fV3 As Single
        Dim fV4 As Single
        Dim fVLong As Single
        Dim nP1 As Integer
        Dim nV1 As Integer
        Dim nV2 As Integer
        Dim nV3 As Integer
        Dim nV4 As Integer
        Dim oCalc As CCalculationsBase

        Try
            ReDim afPHash(0)
            afPHash(0) = 0

            ' Stops early on missing or empty data.
            If (oDP Is Nothing) OrElse (oDP.NumRec = 0) Then Exit Sub
            With CType(oDP, COTDPBase)
                oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermShort, afPHash)
                anZZP = oCalc.ArrayIntegerData(0)
                anZZV = oCalc.ArrayIntegerData(1)
                oCalc = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermLong, afPHash)
                anZZPLong = oCalc.ArrayIntegerData(0)
                anZZVLong = oCalc.ArrayIntegerData(1)


                'Find last occurence of PPs and V
                For i = 1 To nEndRec
                    ' FindLastPPs only changes its state when a new short-term valley appears, so
                    ' the window at nEndRec is rebuilt by feeding every record from 1 in order. 1
                    ' is the lowest n for which n - 1 is valid.
                    FindLastPPs(fVLong, fP1, fP2, fP3, fP4, fV1, fV2, fV3, fV4, nP1, nV1, nV2, nV3, nV4, i, anZZP, anZZV, anZZPLong, anZZVLong, oDP)
                Next
                ' Six x positions: the four valleys, then the bar before the breakout and the
                ' breakout itself.
                ReDim anXCoord(5)
                anXCoord(0) = nV1
                anXCoord(1) = nV2
                anXCoord(2) = nV3
                anXCoord(3) = nV4
                anXCoord(4) = nEndRec - 1
                anXCoord(5) = nEndRec
                ReDim afYCoord(5)
                afYCoord(0) = oDP.Low(nV1)
                ' V2 and V3 share one height, the lower of their two lows, which draws a flat
                ' bottom between them.
                afYCoord(1) = System.Math.Min(oDP.Low(nV2), oDP.Low(nV3))
                afYCoord(2) = afYCoord(1)
                ' The fourth point takes the lower of V4's low and the low just before the
                ' breakout.
                afYCoord(3) = System.Math.Min(oDP.Low(nV4), oDP.Low(nEndRec - 1))
                afYCoord(4) = System.Math.Min(oDP.Low(nEndRec - 1), oDP.Low(nEndRec))
                afYCoord(5) = oDP.Low(nEndRec)
                ' 6 is the point count that goes with the two arrays.
                oPlot.PlotPricePolyLine(anXCoord, afYCoord, 6, manLineColor(0), manLineStyle(0), manLineWidth(0))
            End With

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a candidate into slot nNumPatterns of atPatternData, then accepts or rejects it; the
    ''' caller raises its count only on True.
    ''' </summary>
    Private Function AddPattern(ByRef atPatternData() As CPatternBase.TypePatternData, ByVal nNumPatterns As Integer, ByVal oDP As CNSDPBase,
                                ByVal nBrokeRec As Integer, ByVal nStartRec As Integer, ByVal fSlope As Single, ByVal fTime As Single,
                                ByRef atResults() As CPatternBase.TypePatternResult, ByVal bSamePPs As Boolean) As Boolean
        Dim nLength As Integer

        ' The slot is created before the checks, so a rejected candidate stays in the array until
        ' it is overwritten or trimmed by the caller.
        ReDim Preserve atPatternData(nNumPatterns)

        With atPatternData(nNumPatterns)
            .nStartRec = nStartRec
            .dStartDate = oDP.Date(.nStartRec)

            .nEndRec = nBrokeRec
            .dEndDate = oDP.Date(.nEndRec)

            nLength = .nEndRec - .nStartRec

            ' And binds tighter than Or, so the spacing tests apply only after a first pattern,
            ' while the length bounds always apply. With the defaults, a breakout 8 records after
            ' the last accepted one fails (8 <= 10), as does a length under 10 or over 100 bars.
            ' bSamePPs rejects a repeat on unchanged pivots.
            If (nNumPatterns > 0) AndAlso (bSamePPs Or (.nEndRec - atPatternData(nNumPatterns - 1).nEndRec <= mafParamValue(0))) _
                    Or (nLength < CInt(mafParamValue(2))) Or (nLength > CInt(mafParamValue(3))) Then
                AddPattern = False : Exit Function
            End If

            ' A length of 16 or less is short and 33 or more is long, so 20 bars is medium.
            Select Case True
                Case nLength <= 16
                    .nTerm = enuTerm.enuTermShort
                Case nLength >= 33
                    .nTerm = enuTerm.enuTermLong
                Case Else
                    .nTerm = enuTerm.enuTermMedium
            End Select
            .nDirection = CPatternBase.enuSignalSign.enuLong
            .sPatternCode = "S"
            ' Both codes are capped. A slope of 2.5 gives 25 and the 1000 fallback gives 40; a
            ' ratio of 2 gives time code 2 and 1000 gives 16. CInt rounds half to even.
            .sSlopeCode = System.Math.Min(40, CInt(fSlope * 10))
            .sTimeCode = System.Math.Min(16, CInt(fTime))
            .nType = CPatternBase.enuPatternType.enuPatternFormed
        End With

        ' AddResult comes from the base class; the lines after it write into atResults at
        ' nNumPatterns, so that element must exist once it returns.
        AddResult(atPatternData, nNumPatterns, atResults, False)
        atResults(nNumPatterns).sDescription = "Saucer"
        atResults(nNumPatterns).sPatternName = msName
        ' The array is sized to NumMeasurements + 1 elements, and only indexes 0 to 2 are written.
        ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements)
        atResults(nNumPatterns).afMeasurements(0) = nLength
        atResults(nNumPatterns).afMeasurements(1) = fSlope
        atResults(nNumPatterns).afMeasurements(2) = fTime
        AddPattern = True
    End Function

    ''' <summary>
    ''' Valleys and peaks must alternate, with V1 above V2, V3 below V4 and each peak above its
    ''' neighbouring valleys; V2 and V3 are not compared. The rise from the lowest valley to P1 must
    ''' exceed the rim height times parameter 1, the breakout price must clear all three inner
    ''' peaks, and fVLong must not be below the floor. With factor 0.5, floor 10 and rim 12 need P1
    ''' above 11. For positive prices, a zeroed P1 or fVLong fails.
    ''' </summary>
    Private Function Saucer(ByVal fVLong As Single, ByVal fMin As Single, ByVal fMax As Single,
                            ByVal fP1 As Single, ByVal fP2 As Single, ByVal fP3 As Single, ByVal fP4 As Single,
                            ByVal fV1 As Single, ByVal fV2 As Single, ByVal fV3 As Single, ByVal fV4 As Single,
                            ByVal nBrokeprice As Single) As Boolean
        ' fmin = Vallley point
        ' fmax = Peak
        ' fp1 = Point 1, of the pattern (short term highest break point
        ' fp2 = long pattern peak
        ' fp3 = short pattern  ascending p4 is the current point, or
        ' fp3 = short pattern descending  and fp4 is the ZZ down 5% from the descending neckline

        Saucer = fV1 > fV2 And fV3 < fV4 And fV4 < fP4 And fP4 > fV3 And fV3 < fP3 And fP3 > fV2 And fV2 < fP2 And fP2 > fV1 And
                 ((fMax - fMin) * mafParamValue(1)) < (fP1 - fMin) And nBrokeprice > System.Math.Max(fP2, System.Math.Max(fP3, fP4)) And fVLong >= fMin
    End Function

    ''' <summary>
    ''' Keeps the window in its ByRef arguments. Slots fill V1 to V4 in order, with 0 meaning empty,
    ''' and each later valley shifts the window left by one. Every price is a bar midpoint, (High +
    ''' Low) / 2, so low 9 and high 11 give 10. The caller owns this state, starts it at zero and
    ''' must call with increasing n.
    ''' </summary>
    Private Sub FindLastPPs(ByRef fVLong As Single, ByRef fP1 As Single, ByRef fP2 As Single, ByRef fP3 As Single, ByRef fP4 As Single,
                            ByRef fV1 As Single, ByRef fV2 As Single, ByRef fV3 As Single, ByRef fV4 As Single,
                            ByRef nP1 As Integer, ByRef nV1 As Integer, ByRef nV2 As Integer, ByRef nV3 As Integer, ByRef nV4 As Integer,
                            ByVal n As Integer, ByVal anZZP() As Integer, ByVal anZZV() As Integer, ByVal anZZPLong() As Integer, ByVal anZZVLong() As Integer,
                            ByVal oDP As CNSDPBase)
        Dim nCon As Integer
        Dim i As Integer

        ' Acts only on a record where the short-term valley index changes and a long-term peak
        ' exists; otherwise the window is left as it is.
        If (anZZV(n) <> anZZV(n - 1)) And (anZZPLong(n) <> -1) Then
            Select Case True
                Case fV1 = 0
                    nV1 = anZZV(n)
                    fV1 = (oDP.Low(nV1) + oDP.High(nV1)) / 2
                    'Find only bounced that come from bottoms.
                    If (anZZPLong(n) < nV1) And (anZZVLong(n) <> -1) Then
                        nP1 = anZZPLong(n)
                        fP1 = (oDP.High(nP1) + oDP.Low(nP1)) / 2
                        nCon = anZZVLong(n)
                        ' fVLong is the midpoint at the later of the long-term peak and valley
                        ' indexes.
                        fVLong = (oDP.Low(System.Math.Max(nP1, nCon)) + oDP.High(System.Math.Max(nP1, nCon))) / 2
                    Else
                        fP1 = 0 : fVLong = 0
                    End If
                Case fV2 = 0
                    nV2 = anZZV(n)
                    fV2 = (oDP.Low(nV2) + oDP.High(nV2)) / 2
                    ' Each later valley is stored with the current short-term peak as its P value.
                    fP2 = (oDP.High(anZZP(n)) + oDP.Low(anZZP(n))) / 2
                Case fV3 = 0
                    nV3 = anZZV(n)
                    fV3 = (oDP.Low(nV3) + oDP.High(nV3)) / 2
                    fP3 = (oDP.High(anZZP(n)) + oDP.Low(anZZP(n))) / 2
                Case fV4 = 0
                    nV4 = anZZV(n)
                    fV4 = (oDP.Low(nV4) + oDP.High(nV4)) / 2
                    fP4 = (oDP.High(anZZP(n)) + oDP.Low(anZZP(n))) / 2
                Case Else
                    ' The window is full: V1 is dropped, the old V2 becomes the first valley, and
                    ' P1 is recomputed against it.
                    nV1 = nV2
                    fV1 = fV2
                    If (anZZPLong(n) < nV1) Then
                        nP1 = anZZPLong(n)
                        fP1 = (oDP.High(nP1) + oDP.Low(nP1)) / 2
                        nCon = anZZVLong(n)
                        fVLong = (oDP.Low(System.Math.Max(nP1, nCon)) + oDP.High(System.Math.Max(nP1, nCon))) / 2

                        ' If any bar between the long-term peak and the new V1 has a midpoint
                        ' below the valleys that stay in the window, fVLong is zeroed so that
                        ' Saucer rejects it.
                        For i = nP1 + 1 To nV1
                            If (oDP.Low(i) + oDP.High(i)) / 2 < System.Math.Min(fV2, System.Math.Min(fV3, fV4)) Then fVLong = 0 : Exit For
                        Next i
                    Else
                        fP1 = 0 : fVLong = 0
                    End If


                    ' The remaining slots shift down, and the new valley and its peak go into the
                    ' fourth slot.
                    nV2 = nV3
                    fV2 = fV3
                    fP2 = fP3
                    nV3 = nV4
                    fV3 = fV4
                    fP3 = fP4
                    nV4 = anZZV(n)
                    fV4 = (oDP.Low(anZZV(n)) + oDP.High(anZZV(n))) / 2
                    fP4 = (oDP.High(anZZP(n)) + oDP.Low(anZZP(n))) / 2
            End Select
        End If

    End Sub

    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNatErrorDescription As String = String.Empty

            Try
                ParameterEditable = False
                ' An out-of-range index returns False rather than throwing.
                If (nIndex < 0) Or (nIndex >= mabParmIsEditable.Length) Then
                    ParameterEditable = False : Exit Property
                End If
                ParameterEditable = mabParmIsEditable(nIndex)

            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
                'Log it and inform the user about program error
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' Returns Nothing for any input; Length, Slope and Time reach callers through the
    ''' afMeasurements values set in AddPattern.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNatErrorDescription As String = String.Empty
        Try
            CalculateSystemMeasurements = Nothing

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNatErrorDescription)
            'Log it and inform the user about program error
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatErrorDescription, False)
        End Try

    End Function
End Class
