' Finds two-bar inverted-hammer (bullish) and shooting-star (bearish) candle patterns in a data
' pack and draws rectangles around them. FindPatterns and FindAllPatterns follow the same path.
' Each builds a point-and-figure calculation from the box-size and reversal parameters and maps
' its columns and boxes onto per-bar directions with PnFToBar. It then walks the bars, computes
' candle measurements for each bar that passes an ArrTBO test, and passes them to the shared
' bullish and bearish two-bar helpers. PlotAllPatterns reruns FindAllPatterns before drawing, and
' both plot methods choose style index 1 for long signals and 0 for others.
Imports ZenveLor

Public Class CPatternCandleIHM
    Inherits CPatternBase

    ''' <summary>
    ''' Sets up the pattern's metadata through the base-class initialisers, so the order of entries
    ''' in each array is what other methods index by.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Inverted Hammer", "IHM", "Inverted hammer (bullish) and shooting star (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Display entry 0 is "Bearish" and entry 1 is "Bullish", which matches the 0/1 index the
        ' plot methods compute from the signal direction.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Box size is a float parameter with default 1 and reversal is an integer parameter with
        ' default 3; both are read back through mafParamValue(0) and mafParamValue(1).
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        ' Five default strength entries are given, each with value 5, paired with the thresholds
        ' 0, 2, 4, 6 and 8.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub
    '*****************************************************************************************************************************************
    '						HELP FUNCTIONS
    '*****************************************************************************************************************************************


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        'For this pattern all parameters must be positive
        Const PROCEDURE_NAME As String = "ValidParameters"
        ' Both parameters must be strictly greater than zero. A zero or negative box size or
        ' reversal fails and fills sErrorDescription, while sErrorDescription is left untouched on
        ' success.
        Dim sNativeInfo As String = String.Empty
        ' If an exception passes the FilterNativeException filter, it is logged and the function
        ' falls through and returns its default value, False. An exception that the filter rejects
        ' is not caught here and goes on to the caller.
        Try
            ' The non-short-circuit And evaluates both comparisons; for example, box size 0.5 with
            ' reversal 3 passes, while box size 1 with reversal 0 fails.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '***************************************************************************************************************************************
    '						ATRIBUTE PROPERTIES
    '***************************************************************************************************************************************
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            '**********************************************************************************************************************************
            'Input : Pattern Key
            'Output : Pattern Description
            '**********************************************************************************************************************
            Const PROCEDURE_NAME As String = "PatternDescription"
            Dim sNativeInfo As String = String.Empty
            Try
                ' The text comes from the base class's GetDescription for the given key. If
                ' logging handles an exception, the property returns Nothing.
                Return GetDescription(sKey)
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Const PROCEDURE_NAME As String = "PatternDescriptionFromCode"
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returns the same fixed text for every code, whatever sCode holds.
            Return "Dummy Description"
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Const PROCEDURE_NAME As String = "GetAllPatternCodes"
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returns a one-element array holding only "All", so callers see a single code for
            ' this pattern instead of one per variant.
            Dim paPatternCodes(0) As String
            paPatternCodes(0) = "All"
            Return paPatternCodes
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        '**********************************************************************************************************************************
        'Input : Pattern Key
        'Output : Pattern Code
        '**********************************************************************************************************************
        Const PROCEDURE_NAME As String = "GetPatternCodeFromKey"
        Dim sNativeInfo As String = String.Empty
        Try
            ' Keys and codes are the same string for this pattern, so the key is returned
            ' unchanged.
            Return sKey
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    '***************************************************************************************************************************************
    '						FIND FUNCTIONS
    '***************************************************************************************************************************************

    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        '******************************************************************************************************************************
        'input 	oDP - data pack to look for patterns, oIndicatorLib - indicator lib, atPrevResults - pattern results filter by ranges,
        'output	this pattern finds if there are patterns found between these ranges
        '**********************************************************************************************************************
        Const PROCEDURE_NAME As String = "FindPatterns"
        Dim sNativeInfo As String = String.Empty
        Try
            ' The four specs passed to GetDPCalculation are the fixed value 2, the box size, the
            ' reversal rounded to a whole number, and mnNumBarsToRun.
            Dim afSpecs(3) As Single
            'use specs for PnF N&S DP
            afSpecs(0) = 2
            afSpecs(1) = mafParamValue(0)
            ' CInt uses banker's rounding, so a stored reversal of 2.5 becomes 2 and 3.5 becomes
            ' 4.
            afSpecs(2) = CInt(mafParamValue(1))
            afSpecs(3) = mnNumBarsToRun
            Dim oPFDP As COTDPBase = oDP
            ' The point-and-figure calculation is requested from the data pack as a COTDPBase, so
            ' oDP must be of that type for the cast to succeed.
            Dim oPnFnS As CCalculationsBase = oPFDP.GetDPCalculation(7, 1, afSpecs)
            Dim atColPnF() As CPNFColumn
            Dim nNumColPnF, nNumBoxes As Integer
            Dim atBoxesPnF() As CPNFBox
            Dim anBarDir() As enuDirection
            Dim anBarBox(), anBarColNo() As Integer
            Dim afSellStops()() As Single
            Dim tPatternData() As TypePatternData
            Dim tPatternResults() As TypePatternResult
            Dim nNumFound As Integer

            ' The column, box and sell-stop arrays start unallocated and are filled by
            ' PointAndFigureData along with their counts.
            oPnFnS.PointAndFigureData(atColPnF, nNumColPnF, atBoxesPnF, nNumBoxes, afSellStops)
            ' The search returns Nothing only when both the column count and the box count are
            ' zero; one of them being non-zero is enough to continue.
            If nNumColPnF = 0 And nNumBoxes = 0 Then Return Nothing
            If oDP Is Nothing Then Return Nothing
            If oDP.NumRec = 0 Then Return Nothing

            ' Directions are mapped from bar 0 up to nEndRec, not from nStartRec, so anBarDir
            ' covers every bar the loop can reach.
            PnFToBar(anBarDir, anBarBox, anBarColNo, atColPnF, atBoxesPnF, 0, nEndRec)
            Dim oOTDP As COTDPBase = oDP
            Dim afOpen(), afHigh(), afLow(), afClose() As Single
            ' Starting at no earlier than bar 5 keeps i - 5 a valid index for the ArrTBO lookback;
            ' with nStartRec = 2 the loop starts at 5.
            For i As Integer = Math.Max(nStartRec, 5) To nEndRec

                ' A bar is tested only when ArrTBO has risen by at most 5 over the last five bars;
                ' for example, 100 at i - 5 and 105 at i passes, while 100 and 106 does not.
                If oOTDP.ArrTBO(i) - oOTDP.ArrTBO(i - 5) <= 5 Then

                    afOpen = oDP.ArrOpen()
                    afClose = oDP.ArrClose()
                    afHigh = oDP.ArrHigh()
                    afLow = oDP.ArrLow()


                    Dim fNextOpen, fNextHigh, fNextLow, fNextClose, fValue, fCandleHigh, fCandleLow, fCandleGap, fCandleClose, fCandleBody, fCandleRange As Single
                    ' Fills the next-bar and candle values for bar i. These values are then handed
                    ' to both pattern helpers, so this call has to come first.
                    CandleMeasurements(afOpen, afClose, afHigh, afLow, fNextOpen, fNextHigh, fNextLow, fNextClose, fValue, fCandleHigh, fCandleLow, fCandleGap, fCandleClose, fCandleBody, fCandleRange, i)
                    ' The bullish and bearish helpers share tPatternData, tPatternResults and
                    ' nNumFound, so matches of both kinds gather in one list in bar order, and
                    ' nNumFound keeps counting across both calls.
                    TwoBarBullishPatterns(i, oDP, anBarDir, fNextOpen, fCandleClose, fCandleHigh, fNextHigh, fCandleBody, fCandleLow, msName, NumMeasurements, enuCandleType.InvertedHammer, tPatternData, tPatternResults, nNumFound, False)
                    TwoBarBearishPatterns(i, oDP, anBarDir, fNextOpen, fCandleClose, fCandleHigh, fNextHigh, fCandleBody, fCandleLow, msName, NumMeasurements, enuCandleType.ShootingStar, tPatternData, tPatternResults, nNumFound, False)
                End If
            Next i

            ' Returns the results array filled by the helpers. If no bar matched, it is still the
            ' unallocated array declared above.
            Return tPatternResults
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Const PROCEDURE_NAME As String = "FindAllPatterns"
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afSpecs(3) As Single
            Dim oPFDP As COTDPBase
            'use specs for PnF NS DP
            afSpecs(0) = 2
            afSpecs(1) = mafParamValue(0)
            afSpecs(2) = CInt(mafParamValue(1))
            afSpecs(3) = mnNumBarsToRun

            oPFDP = oDP
            Dim oPnFnS As CCalculationsBase = oPFDP.GetDPCalculation(7, 1, afSpecs)

            'get the PF data
            Dim atColPnF() As CPNFColumn
            Dim atBoxesPnF() As CPNFBox
            Dim nNumColPnF, nNumBoxes As Integer
            Dim afSellStops()() As Single
            oPnFnS.PointAndFigureData(atColPnF, nNumColPnF, atBoxesPnF, nNumBoxes, afSellStops)
            ' As in FindPatterns, only a calculation with no columns and no boxes stops the
            ' search.
            If nNumColPnF = 0 And nNumBoxes = 0 Then Return Nothing

            'Collect the parameters
            If oDP Is Nothing Then Return Nothing
            If oDP.NumRec = 0 Then Return Nothing

            'define variables in a "traditional way" since there are many ByRefs
            Dim tPatternData() As TypePatternData
            Dim tPatternResults() As TypePatternResult
            Dim anBarDir() As enuDirection
            Dim anBarBox() As Integer
            Dim anBarColNo() As Integer
            'get PnF direction
            PnFToBar(anBarDir, anBarBox, anBarColNo, atColPnF, atBoxesPnF, 0, oDP.NumRec - 1)

            Dim oOTDP As COTDPBase = oDP
            Dim afOpen(), afHigh(), afLow(), afClose() As Single
            'define all other variables
            Dim fNextOpen, fNextHigh, fNextLow, fNextClose, fValue, fCandleHigh, fCandleLow, fCandleGap, fCandleClose, fCandleBody, fCandleRange As Single
            Dim i, nNumFound As Integer
            ' Scans every bar from 5 to the last record, with the same five-bar ArrTBO test as
            ' FindPatterns, so the first five bars are never tested.
            For i = 5 To oDP.NumRec - 1
                If oOTDP.ArrTBO(i) - oOTDP.ArrTBO(i - 5) <= 5 Then
                    afOpen = oDP.ArrOpen()
                    afClose = oDP.ArrClose()
                    afHigh = oDP.ArrHigh()
                    afLow = oDP.ArrLow()

                    ' The candle values are declared once outside the loop and overwritten for
                    ' each tested bar.
                    CandleMeasurements(afOpen, afClose, afHigh, afLow, fNextOpen, fNextHigh, fNextLow, fNextClose, fValue, fCandleHigh, fCandleLow, fCandleGap, fCandleClose, fCandleBody, fCandleRange, i)

                    TwoBarBullishPatterns(i, oDP, anBarDir, fNextOpen, fCandleClose, fCandleHigh, fNextHigh, fCandleBody, fCandleLow, msName, NumMeasurements, enuCandleType.InvertedHammer, tPatternData, tPatternResults, nNumFound, False)
                    TwoBarBearishPatterns(i, oDP, anBarDir, fNextOpen, fCandleClose, fCandleHigh, fNextHigh, fCandleBody, fCandleLow, msName, NumMeasurements, enuCandleType.ShootingStar, tPatternData, tPatternResults, nNumFound, False)
                End If
            Next
            ' Unlike FindPatterns, this returns the pattern-data array, which PlotAllPatterns
            ' reads for each pattern's start record, end record and direction.
            Return tPatternData
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        '*************************************************************************************************************************
        '   Input:  oDP             - Data Pack for which patterns are to be found
        '           oIndicatorLib   - All calculated indicators in oDP
        '           oPlot           - Plotting object
        'Output:    Method of short patterns finds all patterns on the current DP and draws the patterns on the current DP
        '*************************************************************************************************************************
        Const PROCEDURE_NAME As String = "PlotAllPatterns"
        Dim sNativeInfo As String = String.Empty
        Try
            'Collect the parameters
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            'Find all patterns for the current DP
            Dim tPatternData() As TypePatternData
            ' Runs the full search again on every plot call; this method keeps no stored results.
            tPatternData = FindAllPatterns(oDP, oIndicatorLib)
            ' An empty or missing result means nothing is drawn, and the plot is left unchanged.
            If tPatternData Is Nothing OrElse tPatternData.Length = 0 Then Exit Sub

            'Draw patterns
            Dim nIndex As Integer
            Dim fHigh, fLow As Single
            Dim i, nStartIndex, nEndIndex As Integer

            For i = 0 To tPatternData.Length - 1
                With tPatternData(i)
                    ' IIf returns an Object that is converted to Integer here. A long signal
                    ' selects style 1 (Bullish), and any other direction selects style 0
                    ' (Bearish).
                    nIndex = IIf(.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
                    ' Fills fHigh and fLow with the price extremes across the pattern's bars,
                    ' which become the rectangle's vertical bounds.
                    modPatternUtils.GetExtremes(oDP, .nStartRec, .nEndRec, fHigh, fLow, nEndIndex, nStartIndex)

                    ' Draws one rectangle per pattern from its start record to its end record,
                    ' with the colour, line style and width chosen by direction.
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, fLow, fHigh, manLineColor(nIndex), manLineStyle(nIndex), manLineWidth(nIndex))
                End With
            Next

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        '*************************************************************************************************************************
        '   Input:  oDP             - Data Pack for which patterns are to be found
        '           oIndicatorLib   - All calculated indicators in oDP
        '           oPlot           - Plotting object
        'Output:    Method determines the direction of the pattern and plots the pattern with appropriate color
        '*************************************************************************************************************************
        Const PROCEDURE_NAME As String = "PlotSpecificPattern"
        Dim sNativeInfo As String = String.Empty
        Try
            'Collect the parameters
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            Dim fHigh, fLow As Single
            Dim i, nStartIndex, nEndIndex As Integer
            ' Picks the style index the same way as PlotAllPatterns, so a long result uses the
            ' Bullish settings and any other direction uses the Bearish settings.
            i = IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
            ' The rectangle spans the bar range given by the caller, not the records stored in
            ' tResult.
            modPatternUtils.GetExtremes(oDP, nStartRec, nEndRec, fLow, fHigh, nEndIndex, nStartIndex)

            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fHigh, fLow, manLineColor(i), manLineStyle(i), manLineWidth(i))

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '************************************************************************************************************************
    '                   PATTERN CALCULATION PROPERTIES
    '************************************************************************************************************************
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Const PROCEDURE_NAME As String = "ParameterEditable"
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reports every parameter as not editable, whatever nIndex is passed.
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        '**************************************************************************************************************************
        'Input:     nStartRec, nEndRec  - Searching between these two records, including the edges
        '           oDP                 - Data Pack for which patterns are to be found
        '           oIndicators         - Indicators
        '           oSignals            - All signals for all trading systems for oDP
        '           nIndex              - Index of CPatternBase Object
        '**************************************************************************************************************************
        Const PROCEDURE_NAME As String = "CalculateSystemMeasurements"
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returns Nothing for any inputs, so callers get no measurement array from this
            ' pattern.
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
