' Finds bullish and bearish engulfing candle patterns and draws them on a price chart. A
' point-and-figure chart, built from the Box Size and Reversal parameters, gives each bar a column
' direction for the tests to use. FindPatterns and FindAllPatterns follow the same path: they
' request the point-and-figure calculation from the data provider, map its columns onto bars with
' PnFToBar, and walk the bars from index 5. On each bar they compute candle measurements and pass
' them to the two-bar bullish and bearish tests, along with the pattern arrays and count that the
' method finally returns. PlotAllPatterns runs FindAllPatterns and draws one rectangle per
' pattern, while PlotSpecificPattern draws a single supplied result. Every member except the
' constructor wraps its body in the same filtered handler, which logs the exception and then falls
' through to the member's default return value.
Imports System.Runtime.InteropServices
Imports System.Math
Imports Microsoft.VisualBasic
Imports ZenveLor

Public Class CPatternCandleEL
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Engulfing Lines", "EL", "Bullish and bearish engulfing lines. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Display setting index 0 is Bearish and index 1 is Bullish; the plot methods choose
        ' nColor by this same order, so reordering these names would swap the colours used for the
        ' two directions.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' The order here fixes the meaning of mafParamValue: index 0 is Box Size (a float, default
        ' 1) and index 1 is Reversal (an integer, default 3), and ValidParameters and the
        ' point-and-figure setup read them by these positions.
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' Both Box Size and Reversal must be strictly greater than zero. For example, Box Size 1 with
    ''' Reversal 0 fails and gets the message below, while Box Size 0.5 with Reversal 3 passes.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                Return True
            End If

            sErrorDescription = "Not all parameters are set!"
            Return False

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' The lookup is left to the base class; if it throws and the handler catches it,
                ' the property yields Nothing.
                Return GetDescription(sKey)

            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty
        Try

            ' The same fixed text comes back whatever code is passed in.
            Return "Dummy Description"

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reports a single code, "All", for both directions; GetPatternCodeFromKey below passes keys
    ''' through unchanged, so key and code are the same string.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty
        Try

            'New String() is a way for you to return any number of manual signal codes
            Return New String() {"All"}

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Return sKey

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Scans bars from Max(nStartRec, 5) through nEndRec and returns the result array built up by
    ''' the two-bar tests. Returns Nothing when the point-and-figure chart is empty or there are no
    ''' records, and whatever patternResult holds (possibly Nothing, since it starts unassigned)
    ''' when no test records a match.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
                                ByVal oIndicatorLib As CIndicatorLibBase, _
                                ByVal atPrevResults() As TypePatternResult, _
                                ByVal nStartRec As Integer, _
                                ByVal nEndRec As Integer) As TypePatternResult()
        'Goes back and identifies  &  marks signal conditions
        'when they're met. This is used when the threat level is not acceptable
        'and other signal are considered to see wich recommendation is generated

        Dim sNativeInfo As String = String.Empty
        Try

            Dim patternData() As TypePatternData 'The dates, index, direction of verified (completed) patterns
            Dim patternResult() As TypePatternResult 'Last results for all verified patterns, starting with the last added date index. Used as prev results

            'Pattern specific code
            Dim adblOpen() As Single
            Dim adblHigh() As Single
            Dim adblLow() As Single
            Dim adblClose() As Single

            Dim dblTemp As Single
            Dim dblCurrentClose As Single
            Dim dblCurrentOpen As Single
            Dim dblCurrentHigh As Single
            Dim dblCurrentLow As Single

            Dim dblTradeRatio As Single

            Dim dblClose3 As Single
            Dim dblOpen3 As Single
            Dim dblMidPoint3 As Single
            Dim dblSpread3 As Single
            Dim dblSpreadV3 As Single

            Dim nPatternCount As Integer

            Dim adblPnFParams() As Single  'array containing P&F parameters
            Dim adblPnFValues()() As Single    'array containing all P&F
            Dim aPnFColumns() As CPNFColumn      'collection of P&F columns
            Dim aPnFBoxes() As CPNFBox
            Dim anPnFColType() As enuDirection
            Dim anPnFColumnIdx() As Integer
            Dim anPnFBoxIdx() As Integer

            Dim nNumPnFColumns As Integer
            Dim nNumPnFBoxes As Integer
            Dim oPnF As CCalculationsBase

            ' Four slots are sent to the calculation: the fixed method value 2, Box Size, Reversal
            ' rounded with CInt, and mnNumBarsToRun as the range. CInt uses banker's rounding, so
            ' a Reversal of 2.5 becomes 2 and 3.5 becomes 4.
            ReDim adblPnFParams(3)
            adblPnFParams(0) = 2 'Method
            adblPnFParams(1) = mafParamValue(0) 'Box size
            adblPnFParams(2) = CInt(mafParamValue(1)) 'Reversal size
            adblPnFParams(3) = mnNumBarsToRun 'Range
            ' The provider is cast to COTDPBase to reach GetDPCalculation, and the short-term
            ' point-and-figure calculation is requested with the parameters above; a provider of
            ' any other class makes the cast throw.
            oPnF = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, adblPnFParams)
            ' Columns, boxes, their counts and the value table all come back through the
            ' arguments, which are unassigned until this call fills them.
            oPnF.PointAndFigureData(aPnFColumns, nNumPnFColumns, aPnFBoxes, nNumPnFBoxes, adblPnFValues)

            ' This exits only when both counts are zero; a chart with columns but no boxes, or
            ' boxes but no columns, still goes on to the scan.
            If nNumPnFColumns = 0 And nNumPnFBoxes = 0 Then Return Nothing

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                'No data - cancel any existing patterns
                Return Nothing
            End If

            'Find the earliest P&F column/box corresponding to the earliest price bar
            PnFToBar(anPnFColType, anPnFColumnIdx, anPnFBoxIdx, aPnFColumns, aPnFBoxes, 0, nEndRec)

            ' Starting at 5 keeps nIndex - 5 a valid index for the ArrTBO comparison. With
            ' nStartRec 2 the scan starts at 5; with nStartRec 10 it starts at 10. If nEndRec is
            ' below the start, the body never runs and patternResult stays unassigned.
            For nIndex As Integer = Max(nStartRec, 5) To nEndRec
                'Engulf within about 1 week
                If CType(oDP, COTDPBase).ArrTBO(nIndex) - CType(oDP, COTDPBase).ArrTBO(nIndex - 5) <= 5 Then

                    ' The price arrays are read from the provider on every bar that passes the
                    ' ArrTBO check and go to CandleMeasurements together with nIndex.
                    adblOpen = oDP.ArrOpen()
                    adblClose = oDP.ArrClose()
                    adblHigh = oDP.ArrHigh()
                    adblLow = oDP.ArrLow()

                    ' CandleMeasurements receives the bar index and the local variables
                    ' ByRef-style; the current-bar values and the spread, midpoint, close and open
                    ' values ending in 3 that the two tests below read are the ones it leaves in
                    ' these variables.
                    Call CandleMeasurements(adblOpen, adblClose, adblHigh, adblLow, dblCurrentOpen, dblCurrentClose, dblCurrentHigh, dblCurrentLow, dblTemp, _
                                            dblSpread3, dblSpreadV3, dblTradeRatio, dblMidPoint3, dblClose3, dblOpen3, nIndex)

                    ' Bullish is tested before bearish on the same bar. Both calls get the same
                    ' patternData, patternResult and nPatternCount on every bar, so matches from
                    ' either direction and from all bars gather in those shared variables.
                    ' anPnFColType carries the per-bar point-and-figure direction produced by
                    ' PnFToBar.
                    TwoBarBullishPatterns(nIndex, oDP, anPnFColType, dblCurrentOpen, dblMidPoint3, dblSpread3, dblCurrentClose, dblClose3, dblSpreadV3, msName, NumMeasurements, enuCandleType.EngulfingBull, patternData, patternResult, nPatternCount, False)
                    TwoBarBearishPatterns(nIndex, oDP, anPnFColType, dblCurrentOpen, dblMidPoint3, dblSpread3, dblCurrentClose, dblClose3, dblSpreadV3, msName, NumMeasurements, enuCandleType.EngulfingBear, patternData, patternResult, nPatternCount, False)
                End If
            Next

            ' Returns the result array, whereas FindAllPatterns returns the pattern data array
            ' built by the same calls.
            FindPatterns = patternResult

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same scan as FindPatterns but over every record, from 5 to NumRec - 1, and returns
    ''' the pattern data (start record, end record, direction) that the plot methods read. With five
    ''' or fewer records the loop never runs.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        'FROM FINDPATTERNS:
        'Goes back and identifies  &  marks signal conditions
        'when they're met. This is used when the threat level is not acceptable
        'and other signal are considered to see wich recommendation is generated

        Dim sNativeInfo As String = String.Empty
        Try

            Dim patternData() As TypePatternData
            Dim patternResult() As TypePatternResult

            'Pattern specific code
            Dim adblOpen() As Single
            Dim adblHigh() As Single
            Dim adblLow() As Single
            Dim adblClose() As Single

            Dim dblTemp As Single
            Dim dblCurrentClose As Single
            Dim dblCurrentOpen As Single
            Dim dblCurrentHigh As Single
            Dim dblCurrentLow As Single

            Dim dblTradeRatio As Single

            Dim dblClose3 As Single
            Dim dblOpen3 As Single
            Dim dblMidPoint3 As Single
            Dim dblSpread3 As Single
            Dim dblSpreadV3 As Single

            Dim nPatternCount As Integer

            Dim adblPnFParams() As Single  'array containing P&F parameters
            Dim adblPnFValues()() As Single    'array containing all P&F
            Dim aPnFColumns() As CPNFColumn      'collection of P&F columns
            Dim aPnFBoxes() As CPNFBox
            Dim anPnFColType() As enuDirection
            Dim anPnFColumnIdx() As Integer
            Dim anPnFBoxIdx() As Integer

            Dim nNumPnFColumns As Integer
            Dim nNumPnFBoxes As Integer
            Dim oPnF As CCalculationsBase

            ReDim adblPnFParams(3)
            adblPnFParams(0) = 2 'Method
            adblPnFParams(1) = mafParamValue(0) 'Box size
            adblPnFParams(2) = CInt(mafParamValue(1)) 'Reversal size
            adblPnFParams(3) = mnNumBarsToRun 'Range
            oPnF = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, adblPnFParams)
            oPnF.PointAndFigureData(aPnFColumns, nNumPnFColumns, aPnFBoxes, nNumPnFBoxes, adblPnFValues)

            If nNumPnFColumns = 0 And nNumPnFBoxes = 0 Then Return Nothing

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                'No data - cancel any existing patterns
                Return Nothing
            End If

            'Find the earliest P&F column/box corresponding to the earliest price bar
            PnFToBar(anPnFColType, anPnFColumnIdx, anPnFBoxIdx, aPnFColumns, aPnFBoxes, 0, oDP.NumRec - 1)

            For nIndex As Integer = 5 To oDP.NumRec - 1
                'Engulf within about 1 week
                If CType(oDP, COTDPBase).ArrTBO(nIndex) - CType(oDP, COTDPBase).ArrTBO(nIndex - 5) <= 5 Then

                    adblOpen = oDP.ArrOpen()
                    adblClose = oDP.ArrClose()
                    adblHigh = oDP.ArrHigh()
                    adblLow = oDP.ArrLow()

                    Call CandleMeasurements(adblOpen, adblClose, adblHigh, adblLow, dblCurrentOpen, dblCurrentClose, dblCurrentHigh, dblCurrentLow, dblTemp, _
                                            dblSpread3, dblSpreadV3, dblTradeRatio, dblMidPoint3, dblClose3, dblOpen3, nIndex)

                    TwoBarBullishPatterns(nIndex, oDP, anPnFColType, dblCurrentOpen, dblMidPoint3, dblSpread3, dblCurrentClose, dblClose3, dblSpreadV3, msName, NumMeasurements, enuCandleType.EngulfingBull, patternData, patternResult, nPatternCount, False)
                    TwoBarBearishPatterns(nIndex, oDP, anPnFColType, dblCurrentOpen, dblMidPoint3, dblSpread3, dblCurrentClose, dblClose3, dblSpreadV3, msName, NumMeasurements, enuCandleType.EngulfingBear, patternData, patternResult, nPatternCount, False)
                End If
            Next

            FindAllPatterns = patternData

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try

            Dim dblHi As Single
            Dim dblLo As Single
            Dim nLoIndex As Integer
            Dim nHiIndex As Integer
            Dim nColor As Integer

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            Dim aPatternData() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)
            ' An empty or missing array means no pattern was found, so nothing is drawn.
            If aPatternData Is Nothing OrElse aPatternData.Length = 0 Then Exit Sub

            For nPatternIndex As Integer = 0 To aPatternData.Length - 1
                With aPatternData(nPatternIndex)
                    ' A long direction selects display setting 1 (Bullish); any other direction
                    ' selects 0 (Bearish).
                    nColor = CInt(IIf(.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))

                    ' GetExtremes fills dblLo and dblHi, with their bar indexes, for the pattern's
                    ' span, and these become the rectangle's lower and upper bounds.
                    modPatternUtils.GetExtremes(oDP, .nStartRec, .nEndRec, dblLo, dblHi, nLoIndex, nHiIndex)
                    ' Colour, style and width all follow the direction, as in PlotSpecificPattern.
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, dblHi, dblLo, manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))
                End With
            Next
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one pattern. Only the direction is read from tResult; the rectangle's span comes from
    ''' nStartRec and nEndRec as passed.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim dblHi As Single
            Dim dblLo As Single
            Dim nLoIndex As Integer
            Dim nHiIndex As Integer
            Dim nColor As Integer

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            ' Uses the same colour choice as PlotAllPatterns: long gives index 1, anything else
            ' gives index 0.
            nColor = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))

            modPatternUtils.GetExtremes(oDP, nStartRec, nEndRec, dblLo, dblHi, nLoIndex, nHiIndex)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, dblHi, dblLo, manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for every index, so neither Box Size nor Reversal is reported as editable.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>Calculates and returns system specific measures</summary>
    ''' <param name="nStartRec">the starting record</param>
    ''' <param name="nEndRec">the ending record</param>
    ''' <param name="oDP">a reference to this pattern's businesscontainer</param>
    ''' <param name="oSignals">the business container's signal collection</param>
    ''' <param name="oIndicators">the business container's indicator library</param>
    ''' <param name="nIndex">specifies how many instance of the same signal are in the system</param>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNativeInfo As String = String.Empty
        Try

            ' Returns Nothing for every input, so callers receive no measurement values from this
            ' pattern.
            CalculateSystemMeasurements = Nothing

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
