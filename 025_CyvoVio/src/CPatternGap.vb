' Finds price gaps between bars and classes each one by the point-and-figure column in force on
' the bar before the gap. FindPatterns and FindAllPatterns both build point-and-figure data from
' the provider, map it onto bars with PnFToBar, and compute rolling average gap sizes with
' MovingAverageGap. They then pass each bar whose gap beats Average Gap Factor times the average,
' or the minimum percent, to AddPattern. AddPattern picks the breakaway, measured, exhaustion or
' common class, applies the Gap Type filter, builds the slope and time codes and fills the three
' measurements. mafParamValue is read by index throughout, so the parameter order set up in the
' constructor must stay fixed.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternGap
    Inherits ZenveLor.CPatternBase

    Public Sub New()
        InitializeDescription("Gaps", "GAP", "Price gaps between bars, classed as breakaway, measured, exhaustion or common gaps by the point-and-figure column they open from.")
        ' Display slot 0 is bearish and slot 1 bullish; both plot routines pick slot 1 for long
        ' signals and slot 0 for every other direction.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Parameter indexes used below: 0 to 2 are the minimum column boxes for breakaway,
        ' measured and exhaustion, 3 the gap offset, 4 the average factor, 5 the average window
        ' length, 6 and 7 feed the point-and-figure calculation, 8 the gap type, and 9 and 10 the
        ' percent bounds.
        InitializeParameters(11, New String() {"Breakaway Boxes", "Measured Boxes", "Exhaustion Boxes", "Gap Offset", "Average Gap Factor", "Average Gap Length", "Box Size", "Reversal", "Gap Type", "Minimum Gap Percent", "Maximum Gap Percent"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {3, 3, 5, 1, 2, 20, 1, 3, enuGapType.All, 5, 100})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True, True, True}
        ' Index 8 is tied to enuGapType, and AddPattern compares mafParamValue(8) directly with
        ' those enum values.
        InitializeParameterEnum(8, GetType(enuGapType))
        ' These three names line up with afMeasurements(0) to (2) as AddPattern writes them: class
        ' number, gap percent and bars since reversal.
        InitializeSystemMeasurements(3, New String() {"Gap Type", "Gap Percent", "Bars Since Reversal"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub


    ''' <summary>
    ''' All admits every class, and each other member admits just one class. Their values are one
    ''' higher than the class number AddPattern stores in afMeasurements(0), where Breakaway is 0
    ''' and Common is 3.
    ''' </summary>
    Private Enum enuGapType
        All = 0
        BreakawayOnly = 1
        MeasuredOnly = 2
        ExhaustionOnly = 3
        CommonOnly = 4

    End Enum
    ''' <summary>
    '''  Flags that specify which parameters are editable. Returned to the ParameterEditable property.
    ''' </summary>
    Public mabParmIsEditable() As Boolean

    ''' <summary>
    ''' Number of parameters that can be edited.
    ''' </summary>
    Private mnNumUserEditable As Integer

    ''' <summary>
    ''' Returns TRUE if the params are error free and False otherwise
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try

            ' Only parameters 0 to 7 must be positive. Gap Type may be 0 (All), and the percent
            ' bounds at 9 and 10 are not checked here.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 And mafParamValue(2) > 0 And mafParamValue(3) > 0 And mafParamValue(4) > 0 And
                mafParamValue(5) > 0 And mafParamValue(6) > 0 And mafParamValue(7) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' After a logged exception the function returns its default False and leaves
            ' sErrorDescription unchanged.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Returns the description of the pattern for the given key
    ''' </summary>
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get

            Dim sNativeInfo As String = String.Empty
            Try

                ' The text is chosen by the key's fifth character, through GetDescription.
                PatternDescription = GetDescription(sKey)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Get a pattern's description from its code.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(sCode As String) As String

        Dim sNativeInfo As String = String.Empty
        Try

            ' Every code gets the same fixed text.
            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    '''       Returns an array with the codes of all patterns belonging to the pattern DLL
    '''       The array will be used internaly by the program to identify specific pattern. 
    '''       It must be unique and must NOT change.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()

        Dim sNativeInfo As String = String.Empty
        Try

            ' The one code does not vary with the gap class; the class travels in each result's
            ' slope code instead.
            Dim afCodes(0) As String
            afCodes(0) = "All"
            Return afCodes

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    '''       Given a key, it should return the code of the pattern that corresponds to it
    ''' </summary>
    ''' <param name="sKey">The pattern for which the code is needed</param>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        Dim sNativeInfo As String = String.Empty
        Try

            ' Keys and codes are the same string here, so no lookup is done.
            Return sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function
    ''' <summary>
    '''  Returns the number of parameters that can be edited.
    ''' </summary>
    Public Overloads ReadOnly Property NumUserParms() As Integer
        Get

            Dim sNativeInfo As String = String.Empty
            Dim n As Integer

            Try

                ' Counts the True flags; with the eleven flags the constructor sets, this gives
                ' 11.
                NumUserParms = 0

                For n = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(n) Then NumUserParms = NumUserParms + 1
                Next n

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    '''       Looks for ALL occurances of the pattern to the specified data and between the start and end record
    ''' </summary>
    ''' <param name="atPrevResults">Results array from previous passes (or from different terms).</param>
    ''' <param name="nStartRec"> The start record for the pattern match</param>
    ''' <param name="nEndRec"> The end record for the pattern match</param>
    Public Overrides Function FindPatterns( _
                              ByVal oDP As CNSDPBase, _
                              ByVal oIndicatorLib As CIndicatorLibBase, _
                              ByVal atPrevResults() As TypePatternResult, _
                              ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()

        Dim sNativeInfo As String = String.Empty
        Try

            Dim nCurrentPattern As Integer
            Dim anBarsSinceRev() As Integer, anDir() As enuDirection, anNumBoxes() As Integer, atPnFBoxes() As CPNFBox, atPnFColumns() As CPNFColumn, atFound() As TypePatternData
            Dim afHigh() As Single, afLow() As Single, afParamSaves()() As Single
            Dim nCyclesFilteredOut As Integer, nTotalCycles As Integer

            Dim afAvgGapUp() As Single, afAvgGapDown() As Single
            Dim atResults() As TypePatternResult

            Dim GapUp As Single, GapDown As Single

            Dim oCalculation As CCalculationsBase
            Dim oDPPnF As COTDPBase
            Dim nRec As Integer

            Dim afParms(3) As Single

            ' afParms(1) takes parameter 6 (Box Size) as it stands, and afParms(2) takes parameter
            ' 7 (Reversal) rounded to a whole number.
            afParms(0) = 1    'Reversal = 1 box
            afParms(1) = mafParamValue(6)   '2
            afParms(2) = CInt(mafParamValue(7))   'BoxSize
            afParms(3) = mnNumBarsToRun     'Only CurrentBar - 1 for real time data


            ' GetDPCalculation and ArrTBO are reached through COTDPBase, so oDP must be of that
            ' type at run time or this conversion throws.
            oDPPnF = oDP

            oCalculation = oDPPnF.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermLong, afParms)

            ' When PointAndFigureData reports no cycles at all, kept or filtered out, there is
            ' nothing to map onto bars, and Nothing is returned.
            oCalculation.PointAndFigureData(atPnFColumns, nTotalCycles, atPnFBoxes, nCyclesFilteredOut, afParamSaves)
            If nTotalCycles = 0 And nCyclesFilteredOut = 0 Then Return Nothing
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing
            'First - get the shape of the day
            PnFToBar(anDir, anNumBoxes, anBarsSinceRev, atPnFColumns, atPnFBoxes, nStartRec, nEndRec)

            ' PnFToBar, just above, leaves per-bar direction, box count and bars-since-reversal
            ' arrays that AddPattern reads at the bar before each gap. The MovingAverageGap call
            ' below starts at nStartRec - offset - 1, the earliest index the loop reads from the
            ' averages; for example, nStartRec 50 with offset 1 starts it at 48.
            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            'If the gap percent is greater than GapPercentFilter then filter out the day
            Call MovingAverageGap(Math.Max(0, nStartRec - CInt(mafParamValue(3)) - 1), nEndRec, afHigh, afLow, afAvgGapUp, afAvgGapDown)

            ' The lower bound, Average Gap Length + Gap Offset (21 with the defaults), keeps nRec
            ' - offset - 1 and nRec - 1 at or above zero. A bar is tested only when ArrTBO grows
            ' by at most 1 from the previous record.
            For nRec = Math.Max(nStartRec, CInt(mafParamValue(5)) + CInt(mafParamValue(3))) To nEndRec

                '   Get the shape of the day
                If oDPPnF.ArrTBO(nRec) - oDPPnF.ArrTBO(nRec - 1) <= 1 Then
                    ' With k = nRec - offset, GapUp is the percent by which bar k's low clears bar
                    ' k-1's high, capped at 100. A high of 100 followed by a low of 106 gives 6,
                    ' and overlapping bars give a negative value.
                    GapUp = Math.Min((((afLow(nRec - CInt(mafParamValue(3))) - afHigh(nRec - CInt(mafParamValue(3)) - 1)) / afHigh(nRec - CInt(mafParamValue(3)) - 1))) * 100, 100)
                    ' GapDown mirrors this, measured from bar k-1's low down to bar k's high. A
                    ' low of 50 followed by a high of 47 gives 6.
                    GapDown = Math.Min((((afLow(nRec - CInt(mafParamValue(3)) - 1) - afHigh(nRec - CInt(mafParamValue(3)))) / afLow(nRec - CInt(mafParamValue(3)) - 1))) * 100, 100)

                    ' A gap qualifies if it exceeds Average Gap Factor times the average ending at
                    ' bar k-1, or the rounded Minimum Gap Percent, and is no more than the rounded
                    ' Maximum Gap Percent. With the defaults, an average of 2.5 sets the first bar
                    ' at 5, so a 6% gap passes. An average left at 0 lets any positive gap through
                    ' the first test.
                    If (GapUp > mafParamValue(4) * afAvgGapUp(nRec - CInt(mafParamValue(3)) - 1) Or GapUp > CInt(mafParamValue(9))) And (GapUp <= CInt(mafParamValue(10))) Then
                        ' AddPattern returns False when Gap Type excludes the class it picks. The
                        ' counter then stays put, and the next candidate reuses the same slot.
                        If AddPattern(atFound, atResults, nCurrentPattern, oDP, nRec, enuSignalSign.enuLong, GapUp, anBarsSinceRev, anDir, anNumBoxes) Then nCurrentPattern = nCurrentPattern + 1
                    End If
                    ' For bars whose low is at or below their high, GapUp and GapDown cannot both
                    ' be positive. So with a non-negative Minimum Gap Percent, a bar yields at
                    ' most one candidate.
                    If (GapDown > mafParamValue(4) * afAvgGapDown(nRec - CInt(mafParamValue(3)) - 1) Or GapDown > CInt(mafParamValue(9))) And (GapDown <= CInt(mafParamValue(10))) Then
                        If AddPattern(atFound, atResults, nCurrentPattern, oDP, nRec, enuSignalSign.enuShort, GapDown, anBarsSinceRev, anDir, anNumBoxes) Then nCurrentPattern = nCurrentPattern + 1
                    End If

                End If
            Next nRec

            ' AddPattern grows the arrays before it knows whether it keeps a pattern, so they are
            ' trimmed to the accepted count. With none accepted, ReDim to -1 leaves an empty
            ' array.
            ReDim Preserve atFound(nCurrentPattern - 1)
            ReDim Preserve atResults(nCurrentPattern - 1)

            Return atResults

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' After a logged exception the caller gets Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    '''       Looks for ALL occurances of the pattern to the specified data
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()


        Dim sNativeInfo As String = String.Empty
        Try

            Dim nCurrentPattern As Integer
            Dim anBarsSinceRev() As Integer, anDir() As enuDirection, anNumBoxes() As Integer, atPnFBoxes() As CPNFBox, atPnFColumns() As CPNFColumn, atFound() As TypePatternData
            Dim afHigh() As Single, afLow() As Single, afParamSaves()() As Single
            Dim nCyclesFilteredOut As Integer, nTotalCycles As Integer

            Dim afAvgGapUp() As Single, afAvgGapDown() As Single

            Dim GapUp As Single, GapDown As Single

            Dim oCalculation As CCalculationsBase
            Dim oDPPnF As COTDPBase
            Dim nRec As Integer
            Dim afParms(3) As Single

            ' These settings match FindPatterns. A change to one should be mirrored in the other,
            ' so that PlotAllPatterns draws what FindPatterns reports.
            afParms(0) = 1    'Reversal = 1 box
            afParms(1) = mafParamValue(6)   '2
            afParms(2) = CInt(mafParamValue(7))   'BoxSize
            afParms(3) = mnNumBarsToRun     'Only CurrentBar - 1 for real time data

            oDPPnF = oDP

            oCalculation = oDPPnF.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermLong, afParms)

            oCalculation.PointAndFigureData(atPnFColumns, nTotalCycles, atPnFBoxes, nCyclesFilteredOut, afParamSaves)
            If nTotalCycles = 0 And nCyclesFilteredOut = 0 Then Return Nothing
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing
            'First - get the shape of the day
            PnFToBar(anDir, anNumBoxes, anBarsSinceRev, atPnFColumns, atPnFBoxes, 0, oDP.NumRec - 1)


            ' Here the bar mapping and the averages cover every record, from 0 to NumRec - 1.
            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            'If the gap percent is greater than GapPercentFilter then filter out the day
            Call MovingAverageGap(0, oDP.NumRec - 1, afHigh, afLow, afAvgGapUp, afAvgGapDown)

            ' The same gap tests as the ranged loop in FindPatterns, starting at Average Gap
            ' Length + Gap Offset with no caller-given start.
            For nRec = CInt(mafParamValue(5)) + CInt(mafParamValue(3)) To oDP.NumRec - 1

                '   Get the shape of the day
                If oDPPnF.ArrTBO(nRec) - oDPPnF.ArrTBO(nRec - 1) <= 1 Then
                    GapUp = Math.Min((((afLow(nRec - CInt(mafParamValue(3))) - afHigh(nRec - CInt(mafParamValue(3)) - 1)) / afHigh(nRec - CInt(mafParamValue(3)) - 1))) * 100, 100)
                    GapDown = Math.Min((((afLow(nRec - CInt(mafParamValue(3)) - 1) - afHigh(nRec - CInt(mafParamValue(3)))) / afLow(nRec - CInt(mafParamValue(3)) - 1))) * 100, 100)

                    If (GapUp > mafParamValue(4) * afAvgGapUp(nRec - CInt(mafParamValue(3)) - 1) Or GapUp > CInt(mafParamValue(9))) And (GapUp <= CInt(mafParamValue(10))) Then
                        ' Nothing is passed for the results array, so AddPattern fills a throwaway
                        ' array and only atFound is kept.
                        If AddPattern(atFound, Nothing, nCurrentPattern, oDP, nRec, enuSignalSign.enuLong, GapUp, anBarsSinceRev, anDir, anNumBoxes) Then nCurrentPattern = nCurrentPattern + 1
                    End If
                    If (GapDown > mafParamValue(4) * afAvgGapDown(nRec - CInt(mafParamValue(3)) - 1) Or GapDown > CInt(mafParamValue(9))) And (GapDown <= CInt(mafParamValue(10))) Then
                        If AddPattern(atFound, Nothing, nCurrentPattern, oDP, nRec, enuSignalSign.enuShort, GapDown, anBarsSinceRev, anDir, anNumBoxes) Then nCurrentPattern = nCurrentPattern + 1
                    End If

                End If
            Next nRec

            ' This trims a slot left over from a rejected final candidate; zero accepted patterns
            ' gives an empty array.
            ReDim Preserve atFound(nCurrentPattern - 1)

            Return atFound

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    '''       Plots ALL occurances of the pattern on the chart
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Dim nRec As Integer, nDirection As Integer
        Dim fHighest As Single, fLowest As Single
        Dim atFoundPatterns() As TypePatternData

        Dim nStartRec As Integer, nEndRec As Integer

        Try

            ' An empty provider returns before any scan is run.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            'Call to find all the patterns in a given data period and store that data
            'in the atFoundPatterns() structure that has the same definition as before

            atFoundPatterns = FindAllPatterns(oDP, oIndicatorLib)

            'If no patterns were found exit
            If atFoundPatterns Is Nothing OrElse atFoundPatterns.Length = 0 Then Exit Sub

            'Loop from the first to the last pattern found
            For nRec = 0 To atFoundPatterns.Length - 1
                'Get the color, line style and width based on the pattern direction
                With atFoundPatterns(nRec)
                    ' The rectangle runs from the bar before the gap to the record where the scan
                    ' found it, and its top and bottom come from GetExtremes over that span.
                    nDirection = IIf(.nDirection = enuSignalSign.enuLong, 1, 0)
                    'Enclose the pattern in a rectangle
                    Call GetExtremes(oDP, .nStartRec, .nEndRec, fLowest, fHighest, nStartRec, nEndRec)
                    'Call the function to plot the pattern on the chart
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, fHighest, fLowest, _
                                              manLineColor(nDirection), _
                                              manLineStyle(nDirection), _
                                              manLineWidth(nDirection))

                End With
            Next nRec
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    ''' <summary>
    '''       Plots ONE INSTANCE of the pattern to on a specified chart
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
                                             ByVal tResult As TypePatternResult, _
                                             ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty

        Dim nDirection As Integer
        Dim fHighest As Single, fLowest As Single
        Dim nStart As Integer, nEnd As Integer

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            With tResult
                ' Only the direction comes from tResult. The rectangle spans the nStartRec and
                ' nEndRec passed in, not the records stored in the result.
                nDirection = IIf(.nDirection = enuSignalSign.enuLong, 1, 0)

                ' The extremes over the passed range set the rectangle's top and bottom.
                Call GetExtremes(oDP, nStartRec, nEndRec, fLowest, fHighest, nStart, nEnd)

                Call oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fHighest, fLowest, _
                                               manLineColor(nDirection), _
                                               manLineStyle(nDirection), _
                                               manLineWidth(nDirection))
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub


    ''' <summary>
    ''' Fills slot nNumPatterns of both arrays and returns True only when the class found passes the
    ''' Gap Type filter. nBrokeRec is the scan's nRec. The gap lies between nBrokeRec - offset - 1
    ''' and nBrokeRec - offset, and the class depends on how the high or low at nBrokeRec compares
    ''' with those of the gap bar.
    ''' </summary>
    Private Function AddPattern(ByRef atPatternData() As TypePatternData, _
                           ByRef atResults() As TypePatternResult, _
                           ByVal nNumPatterns As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal nBrokeRec As Integer, _
                           ByVal nDirection As enuSignalSign, _
                           ByVal fGap As Single, _
                           ByVal anBarsSinceRev() As Integer, ByVal anDir() As enuDirection, ByVal anNumBoxes() As Integer) As Boolean

        Dim sNativeInfo As String = String.Empty

        Dim bPatternAdded As Boolean
        Dim nCount As Integer, sName As String

        Try

            ' The slot is created even if the pattern is then rejected. Callers pass the accepted
            ' count, so a rejected slot is overwritten by the next call or trimmed at the end.
            ' afMeasurements is sized from NumMeasurements to hold the three values written below.
            ReDim Preserve atPatternData(nNumPatterns)
            ReDim Preserve atResults(nNumPatterns)
            ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements - 1)


            With atPatternData(nNumPatterns)
                'Set the start/end dates/recs for the pattern
                .nStartRec = nBrokeRec - CInt(mafParamValue(3)) - 1
                ' The pattern starts at the bar before the gap: nBrokeRec 30 with offset 1 gives a
                ' start of 28 and an end of 30.
                .dStartDate = oDP.Date(.nStartRec)
                .nEndRec = nBrokeRec
                .dEndDate = oDP.Date(nBrokeRec)
                .nTerm = enuTerm.enuTermLong
                'Pattern code
                .sPatternCode = "G"   'For Gaps

                'Break-away Gap       A large gap after congestion in the direction of the trend.
                'Measured Gap         A profile of the trend is seen for stability.
                'Exhaustion Gap       A blowoff of the trend. A sudden move over one to two concluding days.
                'Common Gap           Height/low of the next day high/low of the previous day.
                'Occurs within a trading range and usually fills within a few days.

                'Loop through all the possible gap conditions and if one exists call AddResult() to add the pattern
                Select Case nDirection
                    ' Gap up. Select Case True takes the first case that holds, so order matters.
                    ' An up column long enough for both measured and exhaustion, on a bar that
                    ' both rises above and falls below the gap bar, is classed as measured.
                    Case enuSignalSign.enuLong
                        Select Case True
                            ' Breakaway up needs the bar before the gap to sit in a down column of
                            ' at least Breakaway Boxes boxes, and the high at nBrokeRec to be
                            ' above the gap bar's high.
                            Case anDir(.nStartRec) = enuDirection.enuDirectionDown And anNumBoxes(.nStartRec) >= mafParamValue(0) And oDP.High(nBrokeRec) > oDP.High(nBrokeRec - CInt(mafParamValue(3)))
                                'Breakaway gap
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.BreakawayOnly Then
                                    ' If Gap Type excludes a class whose conditions were met, the
                                    ' Select does not move on to Common, and the bar is rejected
                                    ' outright. For example, CommonOnly with breakaway conditions
                                    ' met adds nothing.
                                    .sSlopeCode = "B"
                                    atResults(nNumPatterns).afMeasurements(0) = 0
                                    ' The digit after the letter is how far the column's box count
                                    ' exceeds its minimum, capped at 9. Seven boxes against a
                                    ' minimum of 3 gives B4.
                                    nCount = anNumBoxes(.nStartRec) - CInt(mafParamValue(0))
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(nCount, 9))
                                    .nDirection = enuSignalSign.enuLong
                                    bPatternAdded = True

                                End If
                            ' Measured up needs an up column of at least Measured Boxes and the
                            ' same rising-high test as breakaway.
                            Case anDir(.nStartRec) = enuDirection.enuDirectionUp And anNumBoxes(.nStartRec) >= mafParamValue(1) And oDP.High(nBrokeRec) > oDP.High(nBrokeRec - CInt(mafParamValue(3)))
                                'Measured gap
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.MeasuredOnly Then
                                    .sSlopeCode = "M"
                                    atResults(nNumPatterns).afMeasurements(0) = 1
                                    nCount = anNumBoxes(.nStartRec) - CInt(mafParamValue(1))
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(nCount, 9))
                                    .nDirection = enuSignalSign.enuLong
                                    bPatternAdded = True

                                End If
                            ' Exhaustion up needs an up column of at least Exhaustion Boxes, with
                            ' the low at nBrokeRec below the gap bar's low.
                            Case anDir(.nStartRec) = enuDirection.enuDirectionUp And anNumBoxes(.nStartRec) >= mafParamValue(2) And oDP.Low(nBrokeRec) < oDP.Low(nBrokeRec - CInt(mafParamValue(3)))
                                'Exhaustion gap
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.ExhaustionOnly Then
                                    .sSlopeCode = "E"
                                    atResults(nNumPatterns).afMeasurements(0) = 2
                                    nCount = anNumBoxes(.nStartRec) - CInt(mafParamValue(2))
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(nCount, 9))
                                    ' An exhaustion gap up is reported as a short signal, against
                                    ' the direction of the gap.
                                    .nDirection = enuSignalSign.enuShort
                                    bPatternAdded = True
                                End If
                            ' Common covers every bar that failed the three tests above. Its digit
                            ' is the raw box count capped at 9, not an excess over a minimum.
                            Case Else
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.CommonOnly Then
                                    'Common gap
                                    .sSlopeCode = "C"
                                    atResults(nNumPatterns).afMeasurements(0) = 3
                                    .nDirection = enuSignalSign.enuLong
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(anNumBoxes(.nStartRec), 9))
                                    bPatternAdded = True

                                End If

                        End Select 'Select Case True
                    ' Gap down mirrors the gap-up cases. Breakaway needs an up column and a lower
                    ' low, measured a down column and a lower low, and exhaustion a down column
                    ' and a higher high.
                    Case enuSignalSign.enuShort
                        Select Case True
                            Case anDir(.nStartRec) = enuDirection.enuDirectionUp And anNumBoxes(.nStartRec) >= mafParamValue(0) And oDP.Low(nBrokeRec) < oDP.Low(nBrokeRec - CInt(mafParamValue(3)))
                                'Breakaway gap
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.BreakawayOnly Then
                                    .sSlopeCode = "B"
                                    atResults(nNumPatterns).afMeasurements(0) = 0
                                    nCount = anNumBoxes(.nStartRec) - CInt(mafParamValue(0))
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(nCount, 9))
                                    .nDirection = enuSignalSign.enuShort
                                    bPatternAdded = True

                                End If
                            Case anDir(.nStartRec) = enuDirection.enuDirectionDown And anNumBoxes(.nStartRec) >= mafParamValue(1) And oDP.Low(nBrokeRec) < oDP.Low(nBrokeRec - CInt(mafParamValue(3)))
                                'Measured gap
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.MeasuredOnly Then
                                    .sSlopeCode = "M"
                                    atResults(nNumPatterns).afMeasurements(0) = 1
                                    nCount = anNumBoxes(.nStartRec) - CInt(mafParamValue(1))
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(nCount, 9))
                                    .nDirection = enuSignalSign.enuShort
                                    bPatternAdded = True

                                End If
                            Case anDir(.nStartRec) = enuDirection.enuDirectionDown And anNumBoxes(.nStartRec) >= mafParamValue(2) And oDP.High(nBrokeRec) > oDP.High(nBrokeRec - CInt(mafParamValue(3)))
                                'Exhaustion gap
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.ExhaustionOnly Then
                                    .sSlopeCode = "E"
                                    atResults(nNumPatterns).afMeasurements(0) = 2
                                    nCount = anNumBoxes(.nStartRec) - CInt(mafParamValue(2))
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(nCount, 9))
                                    ' An exhaustion gap down is reported as a long signal.
                                    .nDirection = enuSignalSign.enuLong
                                    bPatternAdded = True
                                End If
                            Case Else
                                If mafParamValue(8) = enuGapType.All Or mafParamValue(8) = enuGapType.CommonOnly Then
                                    'Common gap
                                    .sSlopeCode = "C"
                                    atResults(nNumPatterns).afMeasurements(0) = 3
                                    ' A common gap keeps the gap's own direction, here short.
                                    .nDirection = enuSignalSign.enuShort
                                    .sSlopeCode = .sSlopeCode & CStr(Math.Min(anNumBoxes(.nStartRec), 9))
                                    bPatternAdded = True

                                End If

                        End Select 'Select Case True
                End Select 'Select Case nDirection

                'Add Gap percent and days between gap to the code
                .sSlopeCode = .sSlopeCode & CStr(Math.Min(CInt(fGap * 2), 9))        'Gap percent is coded by 0 to 9
                ' The slope code just got the gap digit min(CInt(fGap*2), 9), so 3.4% gives 7 and
                ' 6% gives 9. The unrounded percent is stored here as measurement 1.
                atResults(nNumPatterns).afMeasurements(1) = fGap
                ' Bars since reversal at the start bar is capped at 9 for the time code but stored
                ' uncapped as measurement 2.
                .sTimeCode = CStr(Math.Min(anBarsSinceRev(.nStartRec), 9))
                atResults(nNumPatterns).afMeasurements(2) = anBarsSinceRev(.nStartRec)
                .nType = enuPatternType.enuPatternFormed
            End With

            'If the pattern was added succesfully get the description and the summary
            If bPatternAdded Then
                ' GetDescription reads the fifth character of the name AddResult returns, so that
                ' name must carry the class letter there for a known description.
                sName = AddResult(atPatternData, nNumPatterns, atResults, False)
                atResults(nNumPatterns).sDescription = GetDescription(sName)
                atResults(nNumPatterns).sPatternName = msName
            End If
            Return bPatternAdded

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Sets each entry from nStartRec to nEndRec to the mean of the positive gap percents over the
    ''' Average Gap Length bar pairs ending at that record. Overlapping and zero-gap pairs are left
    ''' out of both the sum and the count.
    ''' </summary>
    Private Sub MovingAverageGap(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afHigh() As Single, ByVal afLow() As Single, ByRef afAvgGapUp() As Single, ByRef afAvgGapDown() As Single)

        Dim nCountUp As Integer, nCountDown As Integer
        Dim nRec As Integer, lLoop As Integer
        Dim fLocalGapUp As Single, fLocalGapDown As Single
        Dim SumGapUp As Single, SumGapDown As Single

        ' Both arrays are recreated with nEndRec + 1 zeroed entries. Records before the first
        ' computed one, or with no positive gap in their window, read as 0.
        ReDim afAvgGapUp(nEndRec)
        ReDim afAvgGapDown(nEndRec)

        ' Starting no lower than the window length keeps lLoop - 1 at or above 0 in the first
        ' window.
        For nRec = Math.Max(CInt(mafParamValue(5)), nStartRec) To nEndRec

            SumGapDown = 0
            SumGapUp = 0
            nCountUp = 0
            nCountDown = 0

            ' With a length of 3, up gaps of 2, -1 and 4 percent in the window average to 3, since
            ' only the two positive ones count.
            For lLoop = nRec - CInt(mafParamValue(5)) + 1 To nRec
                ' The division is skipped when the earlier bar's price is zero or negative.
                If afHigh(lLoop - 1) > 0 Then _
                    fLocalGapUp = ((afLow(lLoop) - afHigh(lLoop - 1)) / afHigh(lLoop - 1)) * 100   '(pct mv from h to l)

                If afLow(lLoop - 1) > 0 Then _
                    fLocalGapDown = ((afLow(lLoop - 1) - afHigh(lLoop)) / afLow(lLoop - 1)) * 100    '(pct mv from l to h)

                If fLocalGapUp > 0 Then
                    SumGapUp = SumGapUp + fLocalGapUp
                    nCountUp = nCountUp + 1
                End If

                If fLocalGapDown > 0 Then
                    SumGapDown = SumGapDown + fLocalGapDown
                    nCountDown = nCountDown + 1

                End If

            Next lLoop
            ' An entry stays 0 when no positive gap fell in its window.
            If nCountUp > 0 Then afAvgGapUp(nRec) = SumGapUp / nCountUp
            If nCountDown > 0 Then afAvgGapDown(nRec) = SumGapDown / nCountDown

        Next nRec

    End Sub

    ''' <summary>
    '''       Returns a more appropriate description programatically or through lookup
    ''' </summary>
    Private Function GetDescription(ByVal sKey As String) As String

        Dim sType As String

        ' Mid is 1-based, so this is the fifth character. A key shorter than five characters gives
        ' an empty string and falls to the unknown text.
        sType = Mid(sKey, 5, 1)
        Select Case sType
            Case "B" 'Breakaway Gap
                Return "Breakaway Gap"
            Case "E" 'Exhaustion Gap
                Return "Exhaustion Gap"
            Case "M" 'Measured Gap
                Return "Measured Gap"
            Case "C" 'Common Gap
                Return "Common Gap"
            Case Else
                Return "Unknown pattern!"
        End Select
    End Function

    ''' <summary>
    ''' Returns the flag specifying that the parameter is editable.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                ' An out-of-range index returns False instead of raising an error.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                Else
                    ParameterEditable = mabParmIsEditable(nIndex)
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                                 ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sNativeInfo As String = String.Empty
        Try

            ' Every range gets Nothing; the gap measurements are written per result in AddPattern
            ' instead.
            CalculateSystemMeasurements = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

End Class
