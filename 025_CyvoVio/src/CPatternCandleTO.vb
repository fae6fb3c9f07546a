' Finds three-outside-up and three-outside-down candle patterns and keeps only bars that agree
' with a point-and-figure chart built from the box size and reversal parameters. FindPatterns and
' FindAllPatterns share one pipeline: they ask the data provider for a point-and-figure
' calculation, map its columns onto bars with PnFToBar, then for each bar from index 5 onward
' compute candle measurements and hand them to the bullish tester and then the bearish tester.
' FindPatterns returns result records, while FindAllPatterns returns pattern data that
' PlotAllPatterns draws as one rectangle per pattern. Every member catches only the exceptions
' that the native filter accepts, logs them, and then returns the type's default value.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.CPatternBase

Public Class CPatternCandleTO
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' Display slot 0 is Bearish and slot 1 is Bullish, which matches the nSignal index the
    ''' plotting methods compute. Box Size is a float and Reversal an integer, defaulting to 1 and
    ''' 3, and four system measurement names are registered.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Three Outside", "TO", "Three outside up (bullish) and three outside down (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub


    ''' <summary>
    ''' Both parameters must be strictly positive. For example, box 0.5 with reversal 3 passes, but
    ''' box 0 fails and sets the error text.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            ' And evaluates both comparisons, so each parameter value is read even when the first
            ' test already fails.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                ' The error text is written only on failure, so a passing check leaves the
                ' caller's string as it was.
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' After logging, the function falls through with its default return of False, so a
            ' caught exception reads as invalid parameters.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function


    ''' <summary>
    ''' Description lookups by key go straight to the base class's GetDescription, and only the
    ''' lookup is guarded by the native exception filter.
    ''' </summary>
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return GetDescription(sKey)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    'NOTE: WE DON'T HAVE MULTIPLE SIGNALS FOR THIS PATTERN
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        Dim sNativeInfo As String = String.Empty

        Try
            ' Every code gets the same fixed text, so callers cannot tell codes apart through this
            ' method.
            Return "Dummy Description"
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' A single code, "All", is reported, which fits GetPatternCodeFromKey handing keys back
    ''' unchanged.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()

        Dim sNativeInfo As String = String.Empty

        Try
            ' The bound 0 makes a one-element array.
            Dim asCodes(0) As String
            asCodes(0) = "All"
            GetAllPatternCodes = asCodes
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' The key itself is the code; no lookup or validation happens.
            GetPatternCodeFromKey = sKey
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' nStartRec bounds only the scan loop, while the point-and-figure mapping always starts at bar
    ''' 0 and runs to nEndRec.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal atPrevResults() As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As ZenveLor.CPatternBase.TypePatternResult()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim aasPatternStarts()() As Single
            Dim aanPnFStart() As Integer
            Dim aanDirection() As enuDirection
            Dim aanPnFLength() As Integer
            Dim aPnFBoxes() As CPNFBox
            Dim aPnFCols() As CPNFColumn
            Dim atResults() As ZenveLor.CPatternBase.TypePatternData
            Dim atTempResults() As ZenveLor.CPatternBase.TypePatternResult
            Dim sngOpen As Single
            Dim sngHigh As Single
            Dim sngLow As Single
            Dim sngClose As Single
            Dim sngBodySize As Single
            Dim sngUpShadow As Single
            Dim sngDnShadow As Single
            Dim sngTotalLength As Single
            Dim sngTotalLenPcnt As Single
            Dim sngAveTotalLength As Single
            Dim sngAveBodySize As Single
            Dim nDataCount As Integer
            Dim nColCount As Integer
            Dim nBoxCount As Integer
            Dim i As Integer
            Dim oCalc As CCalculationsBase
            Dim oDP2 As ZenveLor.COTDPBase

            'calculate the PnF for the specific params
            '***************************************************
            Dim afParams(3) As Single
            ' The calculation parameters are, in order: a fixed 2, the box size, the reversal
            ' rounded to an integer by CInt (3.7 becomes 4), and the configured number of bars to
            ' run.
            afParams(0) = 2
            afParams(1) = mafParamValue(0)
            afParams(2) = CInt(mafParamValue(1))
            afParams(3) = mnNumBarsToRun
            ' The provider is used through the COTDPBase type, which gives access to
            ' GetDPCalculation and ArrTBO.
            oDP2 = oDP
            oCalc = oDP2.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)
            ' The calculation fills the column array, the box array, their counts and the pattern
            ' starts through its arguments. An empty chart, with both counts zero, ends the search
            ' before any bar is tested.
            oCalc.PointAndFigureData(aPnFCols, nColCount, aPnFBoxes, nBoxCount, aasPatternStarts)

            'if there are no data then exit from the function
            If nColCount = 0 And nBoxCount = 0 Then Exit Function
            '***************************************************

            'if there is no data - exit from the function
            If oDP Is Nothing Then Exit Function
            ' Every early exit here returns Nothing, because the function's result has not yet
            ' been assigned.
            If oDP.NumRec = 0 Then Exit Function

            '********************************************************
            'create the Pnf count array in terms of the bars
            '********************************************************
            PnFToBar(aanDirection, aanPnFLength, aanPnFStart, aPnFCols, aPnFBoxes, 0, nEndRec)

            'work with PnF now

            For i = Math.Max(nStartRec, 5) To nEndRec
                'we need this check because of the dp shifts over time
                'in theory the 5 preceeding bars should contain at least 3-4 bars
                If oDP2.ArrTBO(i) - oDP2.ArrTBO(i - 5) > 5 Then
                    ' A bar is skipped when ArrTBO grows by more than 5 across the last five
                    ' records. For example, 112 against 105 gives 7 and the bar is skipped, while
                    ' 110 against 105 gives 5 and the bar is tested.
                    Continue For
                End If

                'calculate the essential candlesticks measurements for each bar
                CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, sngOpen, sngHigh, sngLow, sngTotalLength, sngTotalLenPcnt, sngBodySize, sngUpShadow, sngDnShadow, sngClose, sngAveBodySize, sngAveTotalLength, i)

                ' The bullish tester gets this bar's measurements and the per-bar point-and-figure
                ' direction array. atResults, atTempResults and nDataCount are carried from call
                ' to call and bar to bar, and atTempResults is set nowhere else in this method.
                ThreeBarBullishPatterns(i, oDP, aanDirection, sngOpen, sngClose, sngBodySize, sngHigh, sngUpShadow, sngLow, sngDnShadow, msName, NumMeasurements, modPatternUtils.enuCandleType.ThreeOutsideUp, atResults, atTempResults, nDataCount, False)

                ' The bearish test runs on the same bar after the bullish one and shares the same
                ' counter and result arrays, so both directions collect into one set of results.
                ThreeBarBearishPatterns(i, oDP, aanDirection, sngOpen, sngClose, sngBodySize, sngHigh, sngUpShadow, sngLow, sngDnShadow, msName, NumMeasurements, modPatternUtils.enuCandleType.ThreeOutsideDown, atResults, atTempResults, nDataCount, False)
            Next i

            ' Only the TypePatternResult array is returned here; the parallel TypePatternData
            ' array filled by the same calls is returned by FindAllPatterns.
            FindPatterns = atTempResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' This is the same pipeline as FindPatterns, but with no range arguments. It always spans
    ''' record 5 through the last record, so the first five bars are never tested.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As ZenveLor.CPatternBase.TypePatternData()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim aasPatternStarts()() As Single
            Dim aanPnFStart() As Integer
            Dim aanDirection() As enuDirection
            Dim aanPnFLength() As Integer
            Dim aPnFBoxes() As CPNFBox
            Dim aPnFCols() As CPNFColumn
            Dim atResults() As ZenveLor.CPatternBase.TypePatternData
            Dim atTempResults() As ZenveLor.CPatternBase.TypePatternResult
            Dim sngOpen As Single
            Dim sngHigh As Single
            Dim sngLow As Single
            Dim sngClose As Single
            Dim sngBodySize As Single
            Dim sngUpShadow As Single
            Dim sngDnShadow As Single
            Dim sngTotalLength As Single
            Dim sngTotalLenPcnt As Single
            Dim sngAveTotalLength As Single
            Dim sngAveBodySize As Single
            Dim nDataCount As Integer
            Dim nColCount As Integer
            Dim nBoxCount As Integer
            Dim i As Integer
            Dim oCalc As CCalculationsBase
            Dim oDP2 As ZenveLor.COTDPBase

            'calculate the PnF for the specific params
            '***************************************************
            Dim afParams(3) As Single
            afParams(0) = 2
            afParams(1) = mafParamValue(0)
            afParams(2) = CInt(mafParamValue(1))
            afParams(3) = mnNumBarsToRun
            oDP2 = oDP
            oCalc = oDP2.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)
            oCalc.PointAndFigureData(aPnFCols, nColCount, aPnFBoxes, nBoxCount, aasPatternStarts)

            'if there are no data then exit from the function
            If nColCount = 0 And nBoxCount = 0 Then Exit Function
            '***************************************************

            'if there is no data - exit from the function
            If oDP Is Nothing Then Exit Function
            If oDP.NumRec = 0 Then Exit Function

            '********************************************************
            'create the Pnf count array in terms of the bars
            '********************************************************
            PnFToBar(aanDirection, aanPnFLength, aanPnFStart, aPnFCols, aPnFBoxes, 0, oDP.NumRec - 1)

            'work with PnF now

            For i = 5 To oDP.NumRec - 1
                'we need this check because of the dp shifts over time
                'in theory the 5 preceeding bars should contain at least 3-4 bars
                If oDP2.ArrTBO(i) - oDP2.ArrTBO(i - 5) > 5 Then
                    ' This applies the same five-record ArrTBO spacing rule as FindPatterns, so
                    ' both methods accept and skip the same bars.
                    Continue For
                End If

                'calculate the essential candlesticks measurements for each bar
                CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, sngOpen, sngHigh, sngLow, sngTotalLength, sngTotalLenPcnt, sngBodySize, sngUpShadow, sngDnShadow, sngClose, sngAveBodySize, sngAveTotalLength, i)

                ThreeBarBullishPatterns(i, oDP, aanDirection, sngOpen, sngClose, sngBodySize, sngHigh, sngUpShadow, sngLow, sngDnShadow, msName, NumMeasurements, modPatternUtils.enuCandleType.ThreeOutsideUp, atResults, atTempResults, nDataCount, False)

                ThreeBarBearishPatterns(i, oDP, aanDirection, sngOpen, sngClose, sngBodySize, sngHigh, sngUpShadow, sngLow, sngDnShadow, msName, NumMeasurements, modPatternUtils.enuCandleType.ThreeOutsideDown, atResults, atTempResults, nDataCount, False)
            Next i

            ' The TypePatternData array carries nStartRec, nEndRec and nDirection, which
            ' PlotAllPatterns reads for each pattern.
            FindAllPatterns = atResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Patterns are recomputed on every call through FindAllPatterns rather than taken from earlier
    ''' results, and each pattern is drawn independently of the others.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty
        Dim atAllPatterns() As ZenveLor.CPatternBase.TypePatternData
        Dim nSignal As Integer
        Dim sngMin As Single
        Dim sngMax As Single
        Dim nMinPos As Integer
        Dim nMaxPos As Integer
        Dim i As Integer

        Try
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            'find all measures
            atAllPatterns = FindAllPatterns(oDP, oIndicatorLib)

            ' FindAllPatterns returns Nothing on empty data or on a caught exception, so both
            ' checks are needed before indexing.
            If atAllPatterns Is Nothing Then Exit Sub
            If atAllPatterns.Length = 0 Then Exit Sub

            'Loop around all patterns
            For i = 0 To atAllPatterns.Length - 1

                ' Index 1 is used for bullish and 0 for everything else. Colour, style and width
                ' all follow the direction, as in the single-pattern plot.
                nSignal = IIf(atAllPatterns(i).nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)

                'get the extremes
                GetExtremes(oDP, atAllPatterns(i).nStartRec, atAllPatterns(i).nEndRec, sngMax, sngMin, nMaxPos, nMinPos)

                'plot the pattern
                oPlot.PlotPriceEngulfRect(atAllPatterns(i).nStartRec, atAllPatterns(i).nEndRec, sngMin, sngMax, manLineColor(nSignal), manLineStyle(nSignal), manLineWidth(nSignal))

            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub PlotSpecificPattern(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal tResult As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim nSignal As Integer
        Dim sngMin As Single
        Dim sngMax As Single
        Dim nMinPos As Integer
        Dim nMaxPos As Integer

        Try
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            ' enuLong maps to 1, the Bullish display slot, and any other direction maps to 0, the
            ' Bearish slot, matching the constructor's order.
            nSignal = IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)

            'get the extremes
            GetExtremes(oDP, nStartRec, nEndRec, sngMax, sngMin, nMaxPos, nMinPos)

            'plot the pattern
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, sngMin, sngMax, manLineColor(nSignal), manLineStyle(nSignal), manLineWidth(nSignal))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' No parameter index is reported as editable.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The value is False for every nIndex, including indexes beyond the two declared
                ' parameters.
                ParameterEditable = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Nothing is returned for any range, provider or index, so callers receive no values for the
    ''' four measurement names registered in the constructor.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            CalculateSystemMeasurements = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
