' Finds candlestick patterns on a bar chart and draws them, checking each bar against the column
' direction of a point-and-figure chart built from the Box Size and Reversal parameters.
' FindPatterns and FindAllPatterns follow one path. They build the point-and-figure data, map its
' columns onto bars with PnFToBar, and then, for each bar from the fifth onward, compute the
' candle measurements and pass them to the one-, two-, three- and five-bar bullish and bearish
' helpers, which collect matches in shared result arrays. PlotAllPatterns calls FindAllPatterns
' and draws a rectangle around each match's bar range, styled by its direction. Exceptions that
' pass the native-exception filter are logged and cleared, so callers get the method's default
' return value instead of an exception.
Imports ZenveLor
Imports System.Runtime.InteropServices

Public Class CPatternCandle
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Candlesticks", "CAN", "Every one-, two-, three- and five-bar candlestick pattern: hammer, piercing, engulfing, harami, inverted hammer, doji star, counterattack, kicking, stars, three inside and outside, belt hold, soldiers and crows, tasuki, three methods, stick sandwich and their bearish forms. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Display slot 0 is Bearish and slot 1 is Bullish; both plotting methods rely on this
        ' order when they map a long signal to index 1 and any other sign to index 0.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Box Size is a float that defaults to 1 and Reversal is an integer that defaults to 3;
        ' both defaults pass ValidParameters, which requires each value to be above zero.
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        ' Four measurement names are declared, but CalculateSystemMeasurements in this class
        ' returns Nothing for every index.
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub
#Region " Inherited Methods and Properties "


#Region " Inherited Properties and Methods - Defaults are OK "

    'ParameterName
    'FillData
    'NumParams
    'SetParamByKey
#End Region

#Region " Inherited Properties and Methods - Require specific implementation "

    'ValidParameters

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' Receives the native exception details from the filter in the Catch clause, so they can
        ' be appended to the logged stack trace; every method here uses the same pattern.
        Dim sNativeError As String = String.Empty

        ' The When filter decides which exceptions are caught; any exception for which
        ' FilterNativeException returns False goes on to the caller without being logged.
        Try

            ' And evaluates both comparisons. A Box Size of 0.5 with Reversal 3 passes, while
            ' Reversal 0 or a negative Box Size fails and sets the error text.
            If mafParamValue(0) > 0.0 And mafParamValue(1) > 0.0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            ' After a caught exception the function returns its default, False, and
            ' sErrorDescription keeps whatever the caller passed in.
            Err.Clear()

        End Try

    End Function
 
    'PatternDescription
    Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get

            Dim sNativeError As String = String.Empty

            Try

                ' The lookup is handed to the shared pattern utilities, so the text for any key
                ' this class reports comes from there.
                PatternDescription = modPatternUtils.GetDescription(sKey)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

                'Log the error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

                ' If the lookup throws and the exception is caught, the property returns Nothing.
                Err.Clear()

            End Try

        End Get
    End Property

    'PatternDescriptionFromCode
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        Dim sNativeError As String = String.Empty

        Try

            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            Err.Clear()

        End Try

    End Function

    'GetAllPatternCodes

    Public Overrides Function GetAllPatternCodes() As String()

        Dim sNativeError As String = String.Empty

        Try

            ' Only one code is exposed, so all candlestick patterns are reported under this single
            ' code and not one code per pattern.
            Return New String() {"All"}

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            Err.Clear()

        End Try

    End Function

    'GetPatternCodeFromKey
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        Dim sNativeError As String = String.Empty

        Try

            ' Keys and codes are the same string, so the mapping is an identity: "All" maps to
            ' "All".
            Return sKey

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            Err.Clear()

        End Try

    End Function
    'FindPatterns
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()

        ' These point-and-figure and candle variables are filled by the calls below and reused on
        ' every loop pass; the candle values are recomputed for each bar before any helper reads
        ' them.
        Dim alngPNFBoxesDates()() As Single, anFirstRecs() As Integer, adirDirection() As enuDirection, anStarInfo() As Integer
        Dim nNumPNFBoxes As Integer, nNumMovements As Integer
        Dim tBoxGroup() As CPNFBox, tColumnGroup() As CPNFColumn
        Dim tPatternsResult() As TypePatternResult, tPatternsData() As TypePatternData
        Dim candleTopShadow As Single
        Dim candleBottomShadow As Single
        Dim candleBodyInfo As Single
        Dim candlePlus As Single
        Dim candleMinus As Single
        Dim candleSum_1_5_Candle As Single
        Dim candleSum_1_4_Candle As Single
        ' Open, Close, High and Low here are single values that CandleMeasurements writes for the
        ' current bar; they are not the price arrays.
        Dim Open As Single = Nothing
        Dim Close As Single = Nothing
        Dim High As Single = Nothing
        Dim Low As Single = Nothing
        Dim nNumCandles As Integer
        Dim sNativeError As String = String.Empty

        Try

            Dim alngParams(3) As Single, oDPBase As COTDPBase, oCalc As CCalculationsBase
            Dim nCurRec As Integer

            ' Slot 0 is passed as written. Slot 1 is the Box Size, and slot 2 is the Reversal
            ' rounded by CInt, which uses banker's rounding, so 2.5 becomes 2 and 3.5 becomes 4.
            ' Slot 3 is the number of bars to run.
            alngParams(0) = 2
            alngParams(1) = mafParamValue(0)
            alngParams(2) = CInt(mafParamValue(1))
            alngParams(3) = mnNumBarsToRun

            'Get the DP Calculation
            oDPBase = CType(oDP, COTDPBase)
            ' The point-and-figure calculation comes from the data provider for the short term
            ' with the parameters above; it must be obtained before PointAndFigureData can fill
            ' the column and box arrays.
            oCalc = oDPBase.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, nTerm:=enuTerm.enuTermShort, afParam:=alngParams)

            'Calculate the PNF data
            oCalc.PointAndFigureData(tColumnGroup, nNumMovements, tBoxGroup, nNumPNFBoxes, alngPNFBoxesDates)

            ' Nothing is returned only when both counts are zero; a chart with boxes but no
            ' movements still goes on to the bar scan.
            If nNumMovements = 0 And nNumPNFBoxes = 0 Then
                FindPatterns = Nothing
                Exit Try
            End If

            'Check params again
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Try
            End If

            'Get the postition of PNF boxes on the Bar Chart
            PnFToBar(adirDirection, anFirstRecs, anStarInfo, tColumnGroup, tBoxGroup, 0, nEndRec)

            'Find PBs
            For nCurRec = Math.Max(nStartRec, 5) To nEndRec

                'Second condition avoid patterns on long spaces between PNF boxes position
                If (oDPBase.ArrTBO(nCurRec) - oDPBase.ArrTBO(nCurRec - 5)) <= 5 Then

                    '''' One Bar Patterns
                    Dim arrOpen() As Single = oDP.ArrOpen()
                    ' Bars get here only when ArrTBO(nCurRec) minus ArrTBO(nCurRec - 5) is 5 or
                    ' less. For example, 17 at bar 5 and 21 at bar 10 gives 4 and passes, while 17
                    ' and 24 gives 7 and bar 10 is skipped. The loop starts at the larger of
                    ' nStartRec and 5, so nCurRec - 5 is never negative.
                    Dim arrClose() As Single = oDP.ArrClose()
                    Dim arrHigh() As Single = oDP.ArrHigh()
                    Dim arrlow() As Single = oDP.ArrLow()
                    ' CandleMeasurements must run before the pattern helpers because it sets the
                    ' body, shadow, plus and minus values, the bar's prices and the one-to-four
                    ' and one-to-five sums for nCurRec, all of which the helpers read; bars
                    ' skipped by the gap test are never measured.
                    CandleMeasurements(arrOpen, arrClose, arrHigh, arrlow, candleBodyInfo, candleTopShadow, candleBottomShadow, candlePlus, candleMinus, Open,
                    High, Low, Close, candleSum_1_4_Candle, candleSum_1_5_Candle, nCurRec)

                    'Bullish Patterns
                    OneBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, msName, NumMeasurements, tPatternsData, tPatternsResult, nNumCandles, False)

                    'Bearish Patterns
                    OneBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, msName, NumMeasurements, tPatternsData, tPatternsResult, nNumCandles, False)

                    '''' Two Bar Patterns
                    'Bullish Patterns

                    TwoBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow, candleSum_1_4_Candle, High, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    'Bearish Patterns 
                    TwoBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow, candleSum_1_4_Candle, High, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    '''' Three Bar Patterns
                    'Bullish Pattern
                    ThreeBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow,
                                                High, candleBottomShadow, Low, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    'Bearish Pattern
                    ThreeBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow,
                                                 High, candleBottomShadow, Low, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    '''' Five Bar Patterns
                    'Bullish Pattern
                    FiveBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, candleTopShadow, candleBottomShadow, candlePlus, candleMinus, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)
                    'Bearish Pattern
                    FiveBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, candleTopShadow, candleBottomShadow, candlePlus, candleMinus, msName, NumMeasurements, tPatternsData, tPatternsResult, nNumCandles, False)

                End If

            Next

            ' The result is whatever the helper calls left in tPatternsResult; if nothing was
            ' stored there, for example because nEndRec is below the first bar tested, Nothing is
            ' returned.
            FindPatterns = tPatternsResult

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            ' A caught exception leaves the return value at Nothing, even if patterns had already
            ' been found on earlier bars.
            Err.Clear()

        End Try

    End Function

    'FindAllPatterns
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()

        ' Follows the same steps as FindPatterns but scans every record from bar 5 to NumRec - 1
        ' and returns the pattern data array instead of the result array.
        Dim alngPNFBoxesDates()() As Single, anFirstRecs() As Integer, adirDirection() As enuDirection, anStarInfo() As Integer
        Dim nNumPNFBoxes As Integer, nNumMovements As Integer
        Dim tBoxGroup() As CPNFBox, tColumnGroup() As CPNFColumn
        Dim tPatternsData() As TypePatternData, tPatternsResult() As TypePatternResult
        Dim candleTopShadow As Single
        Dim candleBottomShadow As Single
        Dim candleBodyInfo As Single
        Dim candlePlus As Single
        Dim candleMinus As Single
        Dim candleSum_1_5_Candle As Single
        Dim candleSum_1_4_Candle As Single
        Dim Open As Single = Nothing
        Dim Close As Single = Nothing
        Dim High As Single = Nothing
        Dim Low As Single = Nothing
        Dim nNumCandles As Integer
        Dim sNativeError As String = String.Empty

        Try

            Dim alngParams(3) As Single, oDPBase As COTDPBase, oCalc As CCalculationsBase
            Dim nCurRec As Integer

            ' These values are built exactly as in FindPatterns, so both methods run the
            ' point-and-figure calculation with the same settings.
            alngParams(0) = 2
            alngParams(1) = mafParamValue(0)
            alngParams(2) = CInt(mafParamValue(1))
            alngParams(3) = mnNumBarsToRun

            'Get the DP Calculation
            oDPBase = CType(oDP, COTDPBase)
            oCalc = oDPBase.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, nTerm:=enuTerm.enuTermShort, afParam:=alngParams)

            'Calculate the PNF data
            oCalc.PointAndFigureData(tColumnGroup, nNumMovements, tBoxGroup, nNumPNFBoxes, alngPNFBoxesDates)

            If nNumMovements = 0 And nNumPNFBoxes = 0 Then
                FindAllPatterns = Nothing
                Exit Try
            End If

            'Check params again
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                ' A data provider with no records yields Nothing, which PlotAllPatterns treats as
                ' nothing to draw.
                FindAllPatterns = Nothing
                Exit Try
            End If

            'Get the postition of PNF boxes on the Bar Chart
            PnFToBar(adirDirection, anFirstRecs, anStarInfo, tColumnGroup, tBoxGroup, 0, oDP.NumRec - 1)

            'Find PBs        
            For nCurRec = 5 To oDP.NumRec - 1

                'Second condition avoid patterns on long spaces between PNF boxes position
                If (oDPBase.ArrTBO(nCurRec) - oDPBase.ArrTBO(nCurRec - 5)) <= 5 Then

                    '''' One Bar Patterns
                    Dim arrOpen() As Single = oDP.ArrOpen()
                    ' PnFToBar was run over the full range from 0 to NumRec - 1, so every bar this
                    ' loop reaches has direction data; with six records or fewer, only bar 5 or no
                    ' bar is tested.
                    Dim arrClose() As Single = oDP.ArrClose()
                    Dim arrHigh() As Single = oDP.ArrHigh()
                    Dim arrlow() As Single = oDP.ArrLow()
                    ' As in FindPatterns, the measurements for nCurRec must be in place before the
                    ' one-, two-, three- and five-bar helpers below read them.
                    CandleMeasurements(arrOpen, arrClose, arrHigh, arrlow, candleBodyInfo, candleTopShadow, candleBottomShadow, candlePlus, candleMinus, Open,
                    High, Low, Close, candleSum_1_4_Candle, candleSum_1_5_Candle, nCurRec)

                    'Bullish Patterns
                    OneBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, msName, NumMeasurements, tPatternsData, tPatternsResult, nNumCandles, False)

                    'Bearish Patterns
                    OneBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, msName, NumMeasurements, tPatternsData, tPatternsResult, nNumCandles, False)

                    '''' Two Bar Patterns
                    'Bullish Patterns

                    TwoBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow, candleSum_1_4_Candle, High, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    'Bearish Patterns 
                    TwoBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow, candleSum_1_4_Candle, High, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    '''' Three Bar Patterns
                    'Bullish Pattern
                    ThreeBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow,
                                                High, candleBottomShadow, Low, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    'Bearish Pattern
                    ThreeBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, Close, Open, candleTopShadow,
                                                 High, candleBottomShadow, Low, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)

                    '''' Five Bar Patterns
                    'Bullish Pattern
                    FiveBarBullishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, candleTopShadow, candleBottomShadow, candlePlus, candleMinus, msName, NumMeasurements, modPatternUtils.enuCandleType.All, tPatternsData, tPatternsResult, nNumCandles, False)
                    'Bearish Pattern
                    FiveBarBearishPatterns(nCurRec, oDP, adirDirection, candleBodyInfo, candleTopShadow, candleBottomShadow, candlePlus, candleMinus, msName, NumMeasurements, tPatternsData, tPatternsResult, nNumCandles, False)

                End If

            Next

            ' tPatternsData is filled by the same helper calls that fill tPatternsResult; this
            ' method returns the data form, whose start record, end record and direction the
            ' plotting code reads.
            FindAllPatterns = tPatternsData

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            ' After a caught exception the function returns Nothing, and PlotAllPatterns then
            ' draws nothing.
            Err.Clear()

        End Try

    End Function

    'PlotAllPatterns
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim sNativeError As String = String.Empty
        Dim oCalcs() As TypePatternData
        Dim i As Integer, nDirection As Integer
        ' nMinRec and nMaxRec receive the extreme bars from GetExtremes, but only the two price
        ' values are used for drawing.
        Dim nMinRec As Integer, nMaxRec As Integer, svVal As Single, skVal As Single

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Try

            ' The full scan over every record runs again on each call, so drawing time grows with
            ' the number of records.
            oCalcs = FindAllPatterns(oDP, oIndicatorLib)

            ' A result of Nothing or an empty array means no patterns were found, and nothing is
            ' drawn.
            If oCalcs Is Nothing OrElse oCalcs.Length = 0 Then Exit Try

            For i = 0 To oCalcs.Length - 1
                With oCalcs(i)
                    ' A long signal selects style index 1 (Bullish) and any other sign selects 0
                    ' (Bearish), matching the order set in InitializeDisplaySettings.
                    nDirection = CInt(IIf(.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))
                    ' GetExtremes searches only the pattern's own bar range; for example, a
                    ' three-bar pattern on records 40 to 42 gets a rectangle over those bars and
                    ' the two prices found there.
                    modPatternUtils.GetExtremes(oDP, .nStartRec, .nEndRec, skVal, svVal, nMinRec, nMaxRec)
                    ' The two prices are passed to the plot in the reverse of the order
                    ' GetExtremes writes them.
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, svVal, skVal, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
                End With
            Next i

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            ' An exception caught inside the loop ends it, so no rectangles are drawn for the
            ' patterns after the one that failed.
            Err.Clear()

        End Try

    End Sub
    'PlotSpecificPattern
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeError As String = String.Empty
        Dim nDirection As Integer
        Dim nMinRec As Integer, nMaxRec As Integer, sVal As Single, sKVal As Single

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Try

            ' Only the direction is taken from tResult; the bar range comes from the nStartRec and
            ' nEndRec the caller passes in.
            nDirection = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))
            ' The rectangle's prices come from the extremes over the caller's range, found the
            ' same way as in PlotAllPatterns.
            modPatternUtils.GetExtremes(oDP, nStartRec, nEndRec, sKVal, sVal, nMinRec, nMaxRec)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, sVal, sKVal, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            Err.Clear()

        End Try

    End Sub
    'ParameterEditable
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get

            Dim sNativeError As String = String.Empty

            Try

                ' Returns False for every index, including indexes beyond the two declared
                ' parameters.
                ParameterEditable = False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

                'Log the error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

                Err.Clear()

            End Try

        End Get
    End Property
    'CalculateSystemMeasurements
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sNativeError As String = String.Empty

        Try

            ' No measurement values are computed here, so callers get Nothing for every index and
            ' record range.
            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            'Log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

            Err.Clear()

        End Try

    End Function

#End Region

#End Region

End Class
