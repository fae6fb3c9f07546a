' Finds bullish and bearish harami two-bar candle patterns in a data provider's bars and draws
' them. FindPatterns and FindAllPatterns first build a point-and-figure calculation from the box
' size and reversal parameters and turn its columns into a direction sign per bar with PnFToBar.
' They then walk the bars, measure each candle, and hand those measurements and signs to the
' shared two-bar bullish and bearish tests, which add matches to result arrays passed by
' reference. PlotAllPatterns reruns FindAllPatterns and draws a rectangle over each match's price
' range. Every overridden member logs exceptions accepted by FilterNativeException and then falls
' through, so the caller gets Nothing, False or no effect.
Option Strict On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternCandleHAM
    Inherits CPatternBase

    Public Sub New()
        ' The second argument "HAM" is the code this class answers to, and GetPatternCodeFromKey
        ' treats key and code as the same string.
        InitializeDescription("Harami", "HAM", "Bullish and bearish harami. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Display index 0 is "Bearish" and index 1 is "Bullish", which matches the colour index
        ' chosen in both plot methods (1 only for the long direction).
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Defaults are box size 1 and reversal 3; the reversal is stored as a Single and truncated
        ' with CInt before it reaches the point-and-figure calculation.
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        ' Four measurement names are declared, but CalculateSystemMeasurements returns Nothing, so
        ' no values are produced for them.
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        ' Sets five integer values paired index by index with five thresholds 0, 2, 4, 6 and 8.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

#Region "Inherited Properties/Methods"

    ''' <summary>
    ''' Validates the Parameters. Returns true if Parameters OK
    ''' </summary>
    ''' <param name="sErrorDescription">Returns the Error Description</param>
    ''' <returns>True if valid</returns>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try

            ' Both parameters must be strictly positive; for example box size 0.5 with reversal 3
            ' passes, while reversal 0 fails. And evaluates both sides, unlike AndAlso.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then

                Return True

            Else

                ' The error text is written only on failure, so on success the caller's string
                ' keeps whatever it held before.
                sErrorDescription = "Not all parameters are set!"

                Return False

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function


    ''' <summary>
    ''' Returns the Pattern Description given its Key (for the Built-in Patterns the Key is the Code)
    ''' </summary>
    ''' <value>The Key</value>
    ''' <returns>The Pattern Description</returns>
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                ' Delegates to the base class lookup, using the key directly as the code for this
                ' built-in pattern.
                Return GetDescription(sKey)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the Pattern Description given its Code (for the Built-in Patterns the Key is the Code)
    ''' </summary>
    ''' <value>The Pattern Code</value>
    ''' <returns>The Pattern Description</returns>
    ''' <remarks>System Patterns don't need the Code. They use the Key</remarks>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty

        Try

            ' Returns the same fixed text for any code passed in.
            Return "Dummy Description"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Returns all Pattern Codes. This function should be overwritten in each realization
    ''' </summary>
    ''' <returns>The array of Pattern Codes</returns>
    ''' <remarks>System Patterns may return All. This code will Run them All.</remarks>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty

        Try

            ' A single "All" entry stands for every pattern this class finds, so callers run the
            ' whole search rather than one named code.
            Return New String() {"All"}

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty

        Try

            ' Keys and codes are identical here, so the key is returned unchanged.
            Return sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function


#End Region

#Region "Find All Patterns"

    ''' <summary>
    ''' Finds the Specified Patterns
    ''' </summary>
    ''' <param name="oDP">The OT Data Provider</param>
    ''' <param name="nStartRec">The Start recNum where to search for patterns</param>
    ''' <param name="nEndRec">The End recNum where to search for patterns</param>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sNativeInfo As String = String.Empty

        Try

            ' The Parameters
            Dim afParams() As Single = New Single() {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}

            ' The PnF DP
            Dim oPnFDP As COTDPBase = CType(oDP, COTDPBase)
            ' The parameter block is {2, box size, reversal as an integer, mnNumBarsToRun}, and it
            ' is passed to the short-term point-and-figure calculation. The data provider must
            ' actually be a COTDPBase, or the CType cast throws.
            Dim oCalcPnFDP As CCalculationsBase = oPnFDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)

            Dim apPointF() As CPNFColumn = Nothing
            Dim nNumY As Integer = 0
            Dim apBox() As CPNFBox = Nothing
            Dim nNumX As Integer = 0
            ' These five buffers start empty and are filled through ByRef arguments by
            ' PointAndFigureData on the next call.
            Dim afBoxPrice()() As Single = Nothing

            ' Get the Values
            oCalcPnFDP.PointAndFigureData(apPointF, nNumY, apBox, nNumX, afBoxPrice)

            ' If no PnF - return 
            If nNumY = 0 And nNumX = 0 Then Return Nothing

            ' The bar check comes after the point-and-figure work, so an empty provider still
            ' returns Nothing even though the chart was built.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing

            Dim anBar() As Integer = Nothing
            Dim anBarSign() As enuDirection = Nothing
            Dim anBarNum() As Integer = Nothing

            ' Converts point-and-figure columns and boxes into per-bar arrays for records 0
            ' through nEndRec. Starting at 0 rather than nStartRec ensures the sign array covers
            ' every record the loop can reach; only anBarSign is used below.
            PnFToBar(anBarSign, anBarNum, anBar, apPointF, apBox, 0, nEndRec)

            Dim patternResultBase() As TypePatternData = Nothing
            ' Both arrays start as Nothing and are grown by the two-bar routines through ByRef.
            ' This method returns patternResult, so when nothing matches the result is Nothing
            ' rather than an empty array.
            Dim patternResult() As TypePatternResult = Nothing

            Dim nCrntRec As Integer
            Dim fTopBodyPct As Single
            Dim fBottomBodyPct As Single
            Dim fTopBiggerCandle As Single
            Dim fBottomBiggerCandle As Single
            Dim fBodyPct As Single
            Dim fBiggerCandle As Single
            Dim fCandleSize As Single
            Dim fRealBody As Single
            Dim fTopTail As Single
            Dim fBottomTail As Single
            Dim fAverageBars As Single
            ' nCrntIndex is passed by reference to both pattern routines on every bar, so it
            ' carries their running position across the whole loop.
            Dim nCrntIndex As Integer

            ' Loop Constraints
            Dim nOHLCStartRec As Integer = Math.Max(nStartRec, 5)

            ' The lower bound of 5 keeps ArrTBO(nCrntRec - 5) in range; with nStartRec = 2 the
            ' loop starts at 5. A bar is skipped when ArrTBO grew by more than 5 over the previous
            ' five records, for example 12 - 6 = 6.
            For nCrntRec = nOHLCStartRec To nEndRec

                ' No Block with more than 5 bars
                If oPnFDP.ArrTBO(nCrntRec) - oPnFDP.ArrTBO(nCrntRec - 5) > 5 Then Continue For

                ' Fills every candle measurement through ByRef for the current record only; the
                ' values are overwritten on each pass and read right away by the two tests below.
                CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, fCandleSize, fRealBody, fTopTail, fBottomTail, fAverageBars, fBottomBiggerCandle, fBiggerCandle, fTopBiggerCandle, fBottomBodyPct, fBodyPct, fTopBodyPct, nCrntRec)

                ' The bullish and bearish tests both run on the same bar with the same
                ' measurements and signs, so one bar can add two results. Only the candle type
                ' passed in differs.
                TwoBarBullishPatterns(nCrntRec, oDP, anBarSign, fCandleSize, fBottomBodyPct, fBottomBiggerCandle, fRealBody, fBodyPct, fBiggerCandle, msName, NumMeasurements, enuCandleType.HaramiBull, patternResultBase, patternResult, nCrntIndex, False)
                TwoBarBearishPatterns(nCrntRec, oDP, anBarSign, fCandleSize, fBottomBodyPct, fBottomBiggerCandle, fRealBody, fBodyPct, fBiggerCandle, msName, NumMeasurements, enuCandleType.HaramiBear, patternResultBase, patternResult, nCrntIndex, False)

            Next nCrntRec

            ' The returned results cover only bars from nOHLCStartRec to nEndRec that passed the
            ' ArrTBO filter.
            Return patternResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            ' After logging, no Return runs, so the caller receives Nothing just as if no pattern
            ' were found.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Finds the All Patterns
    ''' </summary>
    ''' <param name="oDP">The OT Data Provider</param>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sNativeInfo As String = String.Empty

        Try

            ' The Parameters
            Dim afParams() As Single = New Single() {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}

            ' The PnF DP
            Dim oPnFDP As COTDPBase = CType(oDP, COTDPBase)
            ' Uses the same parameter block as FindPatterns, so both searches work on the same
            ' point-and-figure chart.
            Dim oCalcPnFDP As CCalculationsBase = oPnFDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)

            Dim apPointF() As CPNFColumn = Nothing
            Dim nNumY As Integer = 0
            Dim apBox() As CPNFBox = Nothing
            Dim nNumX As Integer = 0
            Dim afBoxPrice()() As Single = Nothing

            ' Get the Values
            oCalcPnFDP.PointAndFigureData(apPointF, nNumY, apBox, nNumX, afBoxPrice)

            ' If no PnF - return 
            If nNumY = 0 And nNumX = 0 Then Return Nothing

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing

            Dim anBar() As Integer = Nothing
            Dim anBarSign() As enuDirection = Nothing
            Dim anBarNum() As Integer = Nothing

            ' Maps point-and-figure data onto every record of the provider, not a caller-chosen
            ' range.
            PnFToBar(anBarSign, anBarNum, anBar, apPointF, apBox, 0, oDP.NumRec - 1)

            Dim patternResultBase() As TypePatternData = Nothing
            ' FindAllPatterns returns patternResultBase (TypePatternData) instead of
            ' patternResult, and PlotAllPatterns relies on it for start, end and direction.
            Dim patternResult() As TypePatternResult = Nothing

            Dim nCrntRec As Integer
            Dim fTopBodyPct As Single
            Dim fBottomBodyPct As Single
            Dim fTopBiggerCandle As Single
            Dim fBottomBiggerCandle As Single
            Dim fBodyPct As Single
            Dim fBiggerCandle As Single
            Dim fCandleSize As Single
            Dim fRealBody As Single
            Dim fTopTail As Single
            Dim fBottomTail As Single
            Dim fAverageBars As Single
            Dim nCrntIndex As Integer

            ' Loop Constraints
            Dim nOHLCStartRec As Integer = 5

            ' With six or fewer records, for example NumRec = 5, the loop body never runs and the
            ' method returns Nothing.
            For nCrntRec = nOHLCStartRec To oDP.NumRec - 1

                ' No Block with more than 5 bars
                If oPnFDP.ArrTBO(nCrntRec) - oPnFDP.ArrTBO(nCrntRec - 5) > 5 Then Continue For

                CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, fCandleSize, fRealBody, fTopTail, fBottomTail, fAverageBars, fBottomBiggerCandle, fBiggerCandle, fTopBiggerCandle, fBottomBodyPct, fBodyPct, fTopBodyPct, nCrntRec)

                TwoBarBullishPatterns(nCrntRec, oDP, anBarSign, fCandleSize, fBottomBodyPct, fBottomBiggerCandle, fRealBody, fBodyPct, fBiggerCandle, msName, NumMeasurements, enuCandleType.HaramiBull, patternResultBase, patternResult, nCrntIndex, False)
                TwoBarBearishPatterns(nCrntRec, oDP, anBarSign, fCandleSize, fBottomBodyPct, fBottomBiggerCandle, fRealBody, fBodyPct, fBiggerCandle, msName, NumMeasurements, enuCandleType.HaramiBear, patternResultBase, patternResult, nCrntIndex, False)

            Next nCrntRec

            ' Returns Nothing when no bar matched, which PlotAllPatterns checks for before
            ' drawing.
            Return patternResultBase

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Plots All Patterns.
    ''' </summary>
    ''' <param name="oDP">The OT Data Provider</param>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' Recomputes every pattern across the whole provider on each plot call; nothing is
            ' cached between calls.
            Dim tPattern() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)
            If tPattern Is Nothing OrElse tPattern.Length = 0 Then Exit Sub

            Dim nColor As Integer
            Dim fHigh As Single
            Dim fLow As Single
            Dim nHighRec As Integer
            Dim nLowRec As Integer

            For nIndex As Integer = 0 To tPattern.Length - 1
                With tPattern(nIndex)

                    ' Colour index 1 is used for the Positive direction. Every other direction
                    ' uses index 0. Line style and width follow the same index.
                    nColor = CInt(IIf(.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))
                    ' Finds the highest high and lowest low over the pattern's records; the
                    ' records of those extremes are not used.
                    GetExtremes(oDP, .nStartRec, .nEndRec, fHigh, fLow, nHighRec, nLowRec)

                    ' Draws a rectangle from the pattern's first to last record spanning low to
                    ' high, styled by the direction index chosen above.
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, fLow, fHigh, manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))

                End With
            Next nIndex

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Draws one result over the caller's nStartRec and nEndRec rather than the records stored in
    ''' tResult; only the direction is taken from tResult.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
            Dim nColor As Integer = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))
            Dim fHigh As Single
            Dim fLow As Single
            Dim nHighRec As Integer
            Dim nLowRec As Integer
            ' Uses the same extreme search as PlotAllPatterns, so a single pattern looks the same
            ' as it does in the full plot.
            GetExtremes(oDP, nStartRec, nEndRec, fHigh, fLow, nHighRec, nLowRec)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fLow, fHigh, manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

#End Region

#Region "Get/Set Member Properties & Methods"

    ''' <summary>
    ''' No parameter is editable through this property, whatever index is asked for.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get

    End Property

#End Region

#Region "System Measurements"

    ''' <summary>
    ''' Always returns Nothing, so callers get no measurement values for this pattern.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try

            ' nStartRec and nEndRec are the System Active zone
            ' Index is the Index of system TradeArea for confirmation system measurements

            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function


#End Region

End Class
