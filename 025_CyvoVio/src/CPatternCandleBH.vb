' Finds bullish and bearish belt-hold candlestick patterns, using a point-and-figure chart built
' from the box-size and reversal parameters to supply each bar's trend direction, and draws
' rectangles around the patterns it finds. The constructor registers names, display slots,
' parameters and strength defaults with the base class. FindPatterns and FindAllPatterns share one
' pipeline: they request the point-and-figure calculation from the data provider and spread its
' columns onto bars with PnFToBar. They then take candle measurements for each eligible bar and
' hand them to the three-bar bullish and bearish detectors, whose accumulated arrays become the
' return value. The plot methods turn the found patterns into price rectangles coloured by
' direction.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modPublic
Imports ZenveLor.modOTError
Imports System.Math
Imports System.Runtime.InteropServices
Imports CyvoVio.modPatternUtils.enuCandleType

Public Class CPatternCandleBH
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' Each Initialize call registers this pattern's fixed metadata with the base class, and the
    ''' plot and search methods later index into what is stored here.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Belt Hold", "BH", "Bullish and bearish belt holds. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Slot 0 is Bearish and slot 1 is Bullish, and both plot methods choose colour, style and
        ' width by that index, so swapping these names would swap the colours.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' The defaults are a float box size of 1 and an integer reversal of 3, and they reach the
        ' search methods as mafParamValue(0) and mafParamValue(1).
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        ' This registers five strength levels, each with the integer 5, paired with the ascending
        ' values 0, 2, 4, 6 and 8.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' The parameters are accepted only when both the box size and the reversal are strictly
    ''' positive. If the exception filter catches an error before the result is set, the function
    ''' returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const cFUNCTION_NAME As String = "CPatternCandleBH.ValidParameters"
        Dim sMsg As String = String.Empty

        Try

            ' For example, a box size of 0.5 with a reversal of 3 passes, but a box size of 1 with
            ' a reversal of 0 fails and sets the message.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' The description lookup is passed straight to the base GetDescription. If the exception
    ''' filter catches an error, the property returns Nothing.
    ''' </summary>
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Const cFUNCTION_NAME As String = "PatternDescription.Get"
            Dim sMsg As String = String.Empty
            Try

                PatternDescription = GetDescription(sKey)
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
                ' Log the CLR error and exit this routine
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                    & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' The same fixed text is returned whatever code is passed in.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Const cFUNCTION_NAME As String = "PatternDescriptionFromCode"
        Dim sMsg As String = String.Empty
        Try


            PatternDescriptionFromCode = "Dummy Description"

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    ''' <summary>
    ''' Only one code, "All", is reported, and GetPatternCodeFromKey below returns its key
    ''' unchanged, so keys and codes are interchangeable for this pattern.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Const cFUNCTION_NAME As String = "GetAllPatternCodes"
        Dim sMsg As String = String.Empty

        Try

            GetAllPatternCodes = New String() {"All"}
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Const cFUNCTION_NAME As String = "GetPatternCodeFromKey"
        Dim sMsg As String = String.Empty

        Try

            GetPatternCodeFromKey = sKey
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    ''' <summary>
    ''' This scans bars nStartRec through nEndRec and returns the TypePatternResult entries gathered
    ''' by the detectors. FindAllPatterns repeats the same steps over the whole series, so a change
    ''' to detection must be made in both methods.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Const cFUNCTION_NAME As String = "CPatternCandleBH.FindPatterns"
        Dim sMsg As String = String.Empty

        Try

            Dim i As Integer
            Dim anPnFPrice()() As Single
            Dim anPnFTrend() As Integer
            Dim anPnFDirection() As enuDirection
            Dim anPnFTBO() As Integer
            Dim aBox() As CPNFBox
            Dim aColumn() As CPNFColumn
            Dim aPatternData() As TypePatternData
            Dim aAllPatternResults() As TypePatternResult
            Dim nOpen As Single
            Dim nClose As Single
            Dim nHigh As Single
            Dim nLow As Single
            Dim nCloseToFH As Single
            Dim nFHToFL As Single
            Dim nFLToFH As Single
            Dim nCloseToFL As Single
            Dim nOpenToCloseDelta As Single
            Dim nHighToLowDelta As Single
            Dim nAverageRange As Single
            Dim nMode As Integer
            Dim nLevelCode As Integer
            Dim nLevels As Integer

            ' The parameter block puts a fixed 2 in slot 0, the box size in slot 1, the reversal
            ' rounded by CInt in slot 2, and mnNumBarsToRun in slot 3. A reversal of 3 is passed
            ' as 3, and a stored 3.6 would become 4.
            Dim anParams(3) As Single
            anParams(0) = 2
            anParams(1) = mafParamValue(0)
            anParams(2) = CInt(mafParamValue(1))
            anParams(3) = mnNumBarsToRun

            ' The data provider must be a COTDPBase for this cast to succeed. The point-and-figure
            ' calculation is requested for the short term with the parameter block above.
            Dim oCalc As CCalculationsBase = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, anParams)
            ' The column, level, box, mode and price variables declared above are handed to the
            ' calculation to be filled with the chart.
            oCalc.PointAndFigureData(aColumn, nLevels, aBox, nMode, anPnFPrice)
            ' Only when both the level count and the mode are zero is the chart treated as too
            ' short, and Nothing is returned. If either is nonzero, the search continues.
            If nLevels = 0 And nMode = 0 Then
                ' Not enough data
                Return Nothing
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Function
            ' Direction is mapped onto bars from record 0, not from nStartRec, so anPnFDirection
            ' can be indexed by absolute bar number for every bar up to nEndRec.
            PnFToBar(anPnFDirection, anPnFTrend, anPnFTBO, aColumn, aBox, 0, nEndRec)
            ' The loop never starts below 5 because its body reads ArrTBO(i - 5). For example, an
            ' nStartRec of 2 makes bar 5 the first bar examined.
            For i = Max(nStartRec, 5) To nEndRec
                ' A bar is examined only when its ArrTBO value exceeds the value five bars earlier
                ' by at most 5. For example, 100 then 105 passes, but 100 then 106 is skipped.
                If CType(oDP, COTDPBase).ArrTBO(i) - CType(oDP, COTDPBase).ArrTBO(i - 5) <= 5 Then
                    ' The candle quantities for bar i are recomputed into the local variables on
                    ' every pass, so each detector call sees only the current bar's values.
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, nOpen, nClose, nHigh, nLow, nCloseToFH, nFLToFH, nCloseToFL, nHighToLowDelta, nFHToFL, nOpenToCloseDelta, nAverageRange, i)
                    ' Both detectors run on the same bar with the same measurements, and the
                    ' candle type argument selects the belt-hold variant. The pattern-data and
                    ' result arrays are passed on every iteration, so anything found accumulates
                    ' across bars.
                    ThreeBarBullishPatterns(i, oDP, anPnFDirection, nOpen, nFHToFL, nFLToFH, nClose, nCloseToFL, nHigh, nHighToLowDelta, msName, NumMeasurements, enuCandleType.BeltHoldBull, aPatternData, aAllPatternResults, nLevelCode, False)
                    ThreeBarBearishPatterns(i, oDP, anPnFDirection, nOpen, nFHToFL, nFLToFH, nClose, nCloseToFL, nHigh, nHighToLowDelta, msName, NumMeasurements, enuCandleType.BeltHoldBear, aPatternData, aAllPatternResults, nLevelCode, False)
                End If
            Next i

            ' The result stays Nothing unless a detector filled the results array.
            FindPatterns = aAllPatternResults

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' This uses the same pipeline as FindPatterns but covers records 0 to NumRec - 1 and returns
    ''' the TypePatternData array instead of the result array.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Const cFUNCTION_NAME As String = "CPatternCandleBH.FindAllPatterns"
        Dim sMsg As String = String.Empty

        Try

            Dim i As Integer
            Dim anPnFPrice()() As Single
            Dim anPnFTrend() As Integer
            Dim anPnFDirection() As enuDirection
            Dim anPnFTBO() As Integer
            Dim aBox() As CPNFBox
            Dim aColumn() As CPNFColumn
            Dim aPatternData() As TypePatternData
            Dim aAllPatternResults() As TypePatternResult
            Dim nOpen As Single
            Dim nClose As Single
            Dim nHigh As Single
            Dim nLow As Single
            Dim nCloseToFH As Single
            Dim nFHToFL As Single
            Dim nFLToFH As Single
            Dim nCloseToFL As Single
            Dim nOpenToCloseDelta As Single
            Dim nHighToLowDelta As Single
            Dim nAverageRange As Single
            Dim nMode As Integer
            Dim nLevelCode As Integer
            Dim nLevels As Integer

            Dim anParams(3) As Single
            anParams(0) = 2
            anParams(1) = mafParamValue(0)
            anParams(2) = CInt(mafParamValue(1))
            anParams(3) = mnNumBarsToRun

            Dim oCalc As CCalculationsBase = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, anParams)
            oCalc.PointAndFigureData(aColumn, nLevels, aBox, nMode, anPnFPrice)
            If nLevels = 0 And nMode = 0 Then
                ' Not enough data
                Return Nothing
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Function
            ' Direction is mapped across the full record range because the loop below visits every
            ' bar.
            PnFToBar(anPnFDirection, anPnFTrend, anPnFTBO, aColumn, aBox, 0, oDP.NumRec - 1)
            ' With fewer than six records, no bar is examined. For example, a NumRec of 5 gives
            ' For 5 To 4, which runs zero times.
            For i = 5 To oDP.NumRec - 1
                If CType(oDP, COTDPBase).ArrTBO(i) - CType(oDP, COTDPBase).ArrTBO(i - 5) <= 5 Then
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, nOpen, nClose, nHigh, nLow, nCloseToFH, nFLToFH, nCloseToFL, nHighToLowDelta, nFHToFL, nOpenToCloseDelta, nAverageRange, i)
                    ThreeBarBullishPatterns(i, oDP, anPnFDirection, nOpen, nFHToFL, nFLToFH, nClose, nCloseToFL, nHigh, nHighToLowDelta, msName, NumMeasurements, enuCandleType.BeltHoldBull, aPatternData, aAllPatternResults, nLevelCode, False)
                    ThreeBarBearishPatterns(i, oDP, anPnFDirection, nOpen, nFHToFL, nFLToFH, nClose, nCloseToFL, nHigh, nHighToLowDelta, msName, NumMeasurements, enuCandleType.BeltHoldBear, aPatternData, aAllPatternResults, nLevelCode, False)
                End If
            Next i

            ' The pattern data is returned, and it stays Nothing unless a detector filled it.
            FindAllPatterns = aPatternData

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' All patterns are recomputed from scratch on each call, and each one is drawn as a rectangle
    ''' spanning its own start and end records.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const cFUNCTION_NAME As String = "CPatternCandleBH.PlotAllPatterns"
        Dim sMsg As String = String.Empty

        Try

            Dim aPatternData() As TypePatternData
            Dim nHigh As Single
            Dim nLow As Single
            Dim nLineColor As Integer
            Dim i As Integer
            Dim nHighLine As Integer
            Dim nLowLine As Integer
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            aPatternData = FindAllPatterns(oDP, oIndicatorLib)
            ' Nothing is drawn when the search found no patterns or stopped early for lack of
            ' data.
            If aPatternData Is Nothing OrElse aPatternData.Length = 0 Then Exit Sub
            For i = 0 To aPatternData.Length - 1
                ' Long patterns map to slot 1 (Bullish) and every other direction maps to slot 0
                ' (Bearish), matching the constructor's display order.
                nLineColor = IIf(aPatternData(i).nDirection = enuSignalSign.enuLong, 1, 0)
                ' GetExtremes fills the lowest and highest prices across the pattern's record
                ' range, and these become the rectangle's vertical bounds.
                GetExtremes(oDP, aPatternData(i).nStartRec, aPatternData(i).nEndRec, nLow, nHigh, nLowLine, nHighLine)
                ' Colour, style and width are all indexed by direction, as in
                ' PlotSpecificPattern.
                oPlot.PlotPriceEngulfRect(aPatternData(i).nStartRec, aPatternData(i).nEndRec, nHigh, nLow, manLineColor(nLineColor), manLineStyle(nLineColor), manLineWidth(nLineColor))
            Next i

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)

        End Try
    End Sub

    ''' <summary>
    ''' The tResult argument supplies only the direction. The rectangle spans the explicit nStartRec
    ''' and nEndRec arguments, not any range stored in the result.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Const cFUNCTION_NAME As String = "CPatternCandleBH.PlotSpecificPattern"
        Dim sMsg As String = String.Empty
        Try


            Dim nHigh As Single
            Dim nLow As Single

            Dim nLineColor As Integer
            Dim nHighLine As Integer
            Dim nLowLine As Integer
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub


            nLineColor = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)
            ' The extremes are taken over the given range, so a wider range gives a taller
            ' rectangle whenever it adds higher highs or lower lows.
            GetExtremes(oDP, nStartRec, nEndRec, nLow, nHigh, nLowLine, nHighLine)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, nHigh, nLow, manLineColor(nLineColor), manLineStyle(nLineColor), manLineWidth(nLineColor))

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub


    ''' <summary>
    ''' Every index returns False, so neither the box size nor the reversal is reported as editable.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Const cFUNCTION_NAME As String = "ParameterEditable.Get"
            Dim sMsg As String = String.Empty

            Try

                ParameterEditable = False
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
                ' Log the CLR error and exit this routine
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                    & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' This returns Nothing for any inputs, so no measurement values are produced here for the four
    ''' names registered in the constructor.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Const cFUNCTION_NAME As String = "CPatternCandleBH.CalculateSystemMeasurements"
        Dim sMsg As String = String.Empty

        Try

            Return Nothing ' Measurements
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg) = True
            ' Log the CLR error and exit this routine
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf _
                & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function
End Class
