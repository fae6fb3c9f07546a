Option Strict On
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' Two-bar candlestick patterns: piercing (bullish) and dark cloud cover (bearish). They are tested
''' only on bars that pass the ArrTBO zone check.
''' </summary>
Public Class CPatternCandlePL
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Piercing Lines", "PL", "Piercing lines (bullish) and dark cloud cover (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeInfo As String = String.Empty

        ' If an exception passes the FilterNativeException filter, it is logged and the function
        ' returns the Boolean default, False. The other members follow the same pattern and return
        ' Nothing in that case.
        Try
            ' And evaluates both sides. Both parameters must be strictly positive, so zero or a
            ' negative value in either one fails, as with (3, 0).
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The lookup is delegated to GetDescription with the key unchanged.
                PatternDescription = GetDescription(sKey)

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        Dim sNativeInfo As String = String.Empty

        Try
            ' Every code yields the same fixed text, and sCode is not consulted.
            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Overrides Function GetAllPatternCodes() As String()

        Dim sNativeInfo As String = String.Empty

        Try
            ' A one-element array, so "All" is the only code reported.
            Dim sCodeArray(0) As String
            sCodeArray(0) = "All"

            GetAllPatternCodes = sCodeArray

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        Dim sNativeInfo As String = String.Empty

        Try
            '****************************************************************
            '  Generally, the key will be a name,and the pattern code will
            '  correspond to the key (in this case the pattern code is
            '  required in a different function to look up the meta tags
            '  associated with the definition of the pattern. However, you
            '  may want to create a different key, for example for translation
            '  purposes, with the corresponding code still being in English.
            '  In such a case, this function will translate the key into the
            '  corresponding English code.
            '****************************************************************

            GetPatternCodeFromKey = sKey

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function


    ''' <summary>
    ''' Scans bars nStartRec through nEndRec and returns atPattern. With no point-and-figure data or
    ''' no records it returns Nothing.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
                                          ByVal oIndicatorLib As CIndicatorLibBase, _
                                          ByVal atPrevResults() As TypePatternResult, _
                                          ByVal nStartRec As Integer, _
                                          ByVal nEndRec As Integer) As TypePatternResult()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim anParams(3) As Single
            ' Parameter block for the point-and-figure calculation. Slot 0 is fixed at 2, slots 1
            ' and 2 come from the two pattern parameters, and slot 3 is mnNumBarsToRun.
            ' FindAllPatterns builds the same block, so keep both in step.
            anParams(0) = 2
            anParams(1) = mafParamValue(0)
            ' CInt rounds to the nearest whole number, with ties going to even, before the result
            ' is stored back as a Single. So 3.6 becomes 4 and 2.5 becomes 2. A value outside the
            ' Integer range throws OverflowException.
            anParams(2) = CInt(mafParamValue(1))
            anParams(3) = mnNumBarsToRun

            ' The cast needs oDP to be a COTDPBase; any other CNSDPBase throws
            ' InvalidCastException here.
            Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
            Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, anParams)

            '  You can use a custom calculation "as is" or modify it to your specification
            '  by setting CustomizePointAndFigureData = Ture in the range calculations for the
            '  class and modifying the parameters.
            '
            Dim aoPnFColumns() As ZenveLor.CPNFColumn
            Dim aoPnFBoxes() As ZenveLor.CPNFBox = Nothing
            Dim nBoxCount As Integer
            Dim nColCount As Integer
            Dim avKeyValues()() As Single

            ' Columns, boxes and their counts come back from this call. When both counts are zero,
            ' the method returns Nothing before any bar is scanned.
            oCalc.PointAndFigureData(aoPnFColumns, nColCount, aoPnFBoxes, nBoxCount, avKeyValues)

            ' Boxes
            If nColCount = 0 And nBoxCount = 0 Then Return Nothing

            '****************************************************************
            '  Validate parameters as required for this pattern
            '****************************************************************

            If oDP Is Nothing Then Return Nothing
            If oDP.NumRec = 0 Then Return Nothing

            '****************************************************************
            '  Build variable arrays etc. as required for this pattern
            '****************************************************************

            ' Get PnF Bar representation
            Dim aenPnFDirection() As ZenveLor.enuDirection
            Dim anPnFBoxCount() As Integer
            Dim anPnFBoxToBar() As Integer
            ' The point-and-figure mapping is requested from bar 0 through nEndRec, whatever
            ' nStartRec is. It therefore also spans bars before the scan window.
            PnFToBar(aenPnFDirection, anPnFBoxCount, anPnFBoxToBar, aoPnFColumns, aoPnFBoxes, 0, nEndRec)

            '****************************************************************
            '  Next rec, loop, and all other code must be customised for this
            '  pattern. Here is some skeleton code to get you started.
            '****************************************************************

            ' NOTE: Avoid computing new indicator arrays in this function, rather
            '  pass indicator variables into the function and pass the result up
            '  to calling code. The calling code (i.e system with access to CIndicatorLib)

            Dim nPatternCount As Integer = 0
            Dim aoAllPattern() As TypePatternData
            Dim atPattern() As TypePatternResult

            ' Initialise pattern variables
            Dim adOpenValues() As Single, adCloseValues() As Single
            Dim adHighValues() As Single, adLowValues() As Single

            Dim dCandleBodyPrev As Single        ' Body of previous candle (not to be included in pattern)
            Dim dCandleBodyTop As Single         ' Highest of second and first bar (only the first bar if pattern is a doji)
            Dim dCandleBodyMidPointFirst As Single  ' Mid point of body of first bar = dCandleBodyMidPoint if first candle is a doji
            Dim dCandleBodyBottom As Single      ' Lower of second and first bar
            Dim dCandleRangePrev As Single
            Dim dCandleRange As Single           ' Height of first candle in pattern
            Dim dCandleBodyMidpointPrev As Single
            Dim dCandleBodyMidpoint As Single    ' Mid point of the 2 bodies of first and second candles ~ cloud div line
            Dim dCandleBodyMidpointSecond As Single  ' Mid point of body of second bar
            Dim dCloseMidpointDistPrev As Single
            Dim dOpenMidpointDistPrev As Single

            ' Start no earlier than bar 5 because the zone test reads ArrTBO(nBar - 5), and a
            ' lower start would index before the first bar. Bars where ArrTBO rose by more than 5
            ' over those five bars are skipped. For example, 10 at nBar - 5 and 14 at nBar pass (4
            ' <= 5), but 10 and 16 do not. If nEndRec is below the start, the loop never runs and
            ' the method returns Nothing.
            For nBar As Integer = Math.Max(5, nStartRec) To nEndRec

                ' Quick test to see if we have 5 bars within the zone - if not Next bar (saves calc time)
                If (oOTDP.ArrTBO(nBar) - oOTDP.ArrTBO(nBar - 5)) <= 5 Then

                    ' The four price arrays are taken from oDP only for bars that pass the zone
                    ' test. Only those bars are measured and tested for patterns.
                    adOpenValues = oDP.ArrOpen
                    adCloseValues = oDP.ArrClose
                    adHighValues = oDP.ArrHigh
                    adLowValues = oDP.ArrLow

                    '****************************************************************
                    '  Change the number of bars as appropriate for the this
                    '  pattern to CandleMeasurements
                    '****************************************************************
                    CandleMeasurements(adOpenValues, adCloseValues, adHighValues, adLowValues, _
                                                      dCandleBodyTop, _
                                                      dCandleBodyMidPointFirst, _
                                                      dCandleBodyBottom, _
                                                      dCandleRangePrev, _
                                                      dCandleRange, _
                                                      dCandleBodyMidpointSecond, _
                                                      dCloseMidpointDistPrev, _
                                                      dOpenMidpointDistPrev, _
                                                      dCandleBodyPrev, _
                                                      dCandleBodyMidpoint, _
                                                      dCandleBodyMidpointPrev, _
                                                      nBar)

                    ' Patterns for last and previous bar
                    TwoBarBullishPatterns(nBar, oDP, _
                                        aenPnFDirection, _
                                        dCandleBodyTop, _
                                        dCandleBodyPrev, _
                                        dCandleBodyMidpointSecond, _
                                        dCandleBodyMidPointFirst, _
                                        dCandleBodyMidpoint, _
                                        dCloseMidpointDistPrev, _
                                        msName, NumMeasurements, _
                                            enuCandleType.Piercing, aoAllPattern, atPattern, _
                                            nPatternCount, False)
                    '**************************************************
                    '  Bearish Patterns
                    '**************************************************

                    TwoBarBearishPatterns(nBar, oDP, _
                                        aenPnFDirection, _
                                          dCandleBodyTop, _
                                          dCandleBodyPrev, _
                                          dCandleBodyMidpointSecond, _
                                          dCandleBodyMidPointFirst, _
                                          dCandleBodyMidpoint, _
                                          dCloseMidpointDistPrev, _
                                        msName, NumMeasurements, _
                                        enuCandleType.DarkCloudCover, aoAllPattern, atPattern, _
                                        nPatternCount, False)
                End If
            Next nBar

            ' Any results must be returned in ascending start and end bar order
            FindPatterns = atPattern

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Scans the whole series and returns aoAllPattern, the list that PlotAllPatterns draws.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, _
                                              ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim anParams(3) As Single
            anParams(0) = 2
            anParams(1) = mafParamValue(0)
            ' Rounded the same way as in FindPatterns: 3.6 becomes 4 and 2.5 becomes 2.
            anParams(2) = CInt(mafParamValue(1))
            anParams(3) = mnNumBarsToRun

            ' Same cast and calculation request as in FindPatterns.
            Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
            Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, anParams)

            '  You can use a custom calculation "as is" or modify it to your specification
            '  by setting CustomizePointAndFigureData = Ture in the range calculations for the
            '  class and modifying the parameters.
            '
            Dim aoPnFColumns() As ZenveLor.CPNFColumn
            Dim aoPnFBoxes() As ZenveLor.CPNFBox = Nothing
            Dim nBoxCount As Integer
            Dim nColCount As Integer
            Dim avKeyValues()() As Single

            oCalc.PointAndFigureData(aoPnFColumns, nColCount, aoPnFBoxes, nBoxCount, avKeyValues)

            ' Boxes
            If nColCount = 0 And nBoxCount = 0 Then Return Nothing

            '****************************************************************
            '  Validate parameters as required for this pattern
            '****************************************************************

            If oDP Is Nothing Then Return Nothing
            If oDP.NumRec = 0 Then Return Nothing

            '****************************************************************
            '  Build variable arrays etc. as required for this pattern
            '****************************************************************

            ' Get PnF Bar representation
            Dim aenPnFDirection() As ZenveLor.enuDirection
            Dim anPnFBoxCount() As Integer
            Dim anPnFBoxToBar() As Integer
            ' Here the mapping covers the whole series, bar 0 through the last record, to match
            ' the full scan below.
            PnFToBar(aenPnFDirection, anPnFBoxCount, anPnFBoxToBar, aoPnFColumns, aoPnFBoxes, 0, oDP.NumRec - 1)


            '****************************************************************
            '  Next rec, loop, and all other code must be customised for this
            '  pattern. Here is some skeleton code to get you started.
            '****************************************************************

            ' NOTE: Avoid computing new indicator arrays in this function, rather
            '  pass indicator variables into the function and pass the result up
            '  to calling code. The calling code (i.e system with access to CIndicatorLib)

            Dim nPatternCount As Integer = 0
            Dim aoAllPattern() As TypePatternData
            Dim atPattern() As TypePatternResult

            ' Initialise pattern variables
            Dim adOpenValues() As Single, adCloseValues() As Single
            Dim adHighValues() As Single, adLowValues() As Single

            Dim dCandleBodyPrev As Single        ' Body of previous candle (not to be included in pattern)
            Dim dCandleBodyTop As Single         ' Highest of second and first bar (only the first bar if pattern is a doji)
            Dim dCandleBodyMidPointFirst As Single  ' Mid point of body of first bar = dCandleBodyMidPoint if first candle is a doji
            Dim dCandleBodyBottom As Single      ' Lower of second and first bar
            Dim dCandleRangePrev As Single
            Dim dCandleRange As Single           ' Height of first candle in pattern
            Dim dCandleBodyMidpointPrev As Single
            Dim dCandleBodyMidpoint As Single    ' Mid point of the 2 bodies of first and second candles ~ cloud div line
            Dim dCandleBodyMidpointSecond As Single  ' Mid point of body of second bar
            Dim dCloseMidpointDistPrev As Single
            Dim dOpenMidpointDistPrev As Single

            ' Starts at 5 for the same ArrTBO(nBar - 5) look-back. A series of five bars or fewer
            ' never enters the loop, so Nothing is returned.
            For nBar As Integer = 5 To oDP.NumRec - 1

                ' Quick test to see if we have 5 bars within the zone - if not Next bar (saves calc time)
                If (oOTDP.ArrTBO(nBar) - oOTDP.ArrTBO(nBar - 5)) <= 5 Then

                    adOpenValues = oDP.ArrOpen
                    adCloseValues = oDP.ArrClose
                    adHighValues = oDP.ArrHigh
                    adLowValues = oDP.ArrLow

                    '****************************************************************
                    '  Change the number of bars as appropriate for the this
                    '  pattern to CandleMeasurements
                    '****************************************************************
                    CandleMeasurements(adOpenValues, adCloseValues, adHighValues, adLowValues, _
                                                      dCandleBodyTop, _
                                                      dCandleBodyMidPointFirst, _
                                                      dCandleBodyBottom, _
                                                      dCandleRangePrev, _
                                                      dCandleRange, _
                                                      dCandleBodyMidpointSecond, _
                                                      dCloseMidpointDistPrev, _
                                                      dOpenMidpointDistPrev, _
                                                      dCandleBodyPrev, _
                                                      dCandleBodyMidpoint, _
                                                      dCandleBodyMidpointPrev, _
                                                      nBar)

                    ' The bullish and bearish checks receive the same result arrays and the same
                    ' pattern counter, so both directions collect into one list. For each bar the
                    ' bullish check runs first.
                    TwoBarBullishPatterns(nBar, oDP, _
                                        aenPnFDirection, _
                                        dCandleBodyTop, _
                                        dCandleBodyPrev, _
                                        dCandleBodyMidpointSecond, _
                                        dCandleBodyMidPointFirst, _
                                        dCandleBodyMidpoint, _
                                        dCloseMidpointDistPrev, _
                                        msName, NumMeasurements, _
                                        enuCandleType.Piercing, aoAllPattern, atPattern, _
                                        nPatternCount, False)

                    '**************************************************
                    '  Bearish Patterns
                    '**************************************************

                    TwoBarBearishPatterns(nBar, oDP, _
                                        aenPnFDirection, _
                                          dCandleBodyTop, _
                                          dCandleBodyPrev, _
                                          dCandleBodyMidpointSecond, _
                                          dCandleBodyMidPointFirst, _
                                          dCandleBodyMidpoint, _
                                          dCloseMidpointDistPrev, _
                                            msName, NumMeasurements, _
                                          enuCandleType.DarkCloudCover, aoAllPattern, atPattern, _
                                         nPatternCount, False)

                End If

            Next nBar

            ' Any results must be returned in ascending start and end bar order
            FindAllPatterns = aoAllPattern

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, _
                                         ByVal oIndicatorLib As CIndicatorLibBase, _
                                         ByVal oPlot As CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty

        Try
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            ' Each call rescans the whole series, and a null or empty result draws nothing.
            Dim atAllPatternResults() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)

            If atAllPatternResults Is Nothing Then Exit Sub
            If atAllPatternResults.Length = 0 Then Exit Sub

            For nPatternResult As Integer = 0 To atAllPatternResults.Length - 1

                ' Bullish maps to colour index 1 and every other direction uses index 0, so
                ' manLineColor needs at least two entries.
                Dim nLineStyleDirection As Integer = CInt(IIf(atAllPatternResults(nPatternResult).nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))

                ' Just for a sample
                Dim dUpper As Single
                Dim dLower As Single
                Dim nUpperBar As Integer
                Dim nLowerBar As Integer

                ' GetExtremes returns lower then upper, while PlotPriceEngulfRect takes upper then
                ' lower. Keep the argument order straight when editing either call.
                GetExtremes(oDP, atAllPatternResults(nPatternResult).nStartRec, atAllPatternResults(nPatternResult).nEndRec, dLower, dUpper, nLowerBar, nUpperBar)
                ' Colour, style and width all follow direction here, as in PlotSpecificPattern.
                oPlot.PlotPriceEngulfRect(atAllPatternResults(nPatternResult).nStartRec, atAllPatternResults(nPatternResult).nEndRec, dUpper, dLower, manLineColor(nLineStyleDirection), manLineStyle(nLineStyleDirection), manLineWidth(nLineStyleDirection))

            Next nPatternResult

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, _
                                             ByVal oIndicatorLib As CIndicatorLibBase, _
                                             ByVal oPlot As CSystemPlotBase, _
                                             ByVal tResult As TypePatternResult, _
                                             ByVal nStartRec As Integer, _
                                             ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty

        Try
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub

            '****************************************************************
            '  Validate parameters as required for this pattern
            '****************************************************************

            '****************************************************************
            '  Dim any variables required
            '****************************************************************

            Dim nLineStyleDirection As Integer = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))

            ' Just for a sample
            Dim dUpper As Single
            Dim dLower As Single
            Dim nUpperBar As Integer
            Dim nLowerBar As Integer

            ' The box spans the nStartRec and nEndRec passed in, not records taken from tResult;
            ' only tResult.nDirection is read.
            GetExtremes(oDP, nStartRec, nEndRec, dLower, dUpper, nLowerBar, nUpperBar)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, dUpper, dLower, manLineColor(nLineStyleDirection), manLineStyle(nLineStyleDirection), manLineWidth(nLineStyleDirection))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Returns False for every index, so no parameter is editable.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                '****************************************************************
                '  As required. This is the setting for the default case
                '  (I use a CASE statement if required)
                '****************************************************************

                ParameterEditable = False

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Always returns Nothing, so no measurements are supplied.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, _
                                                          ByVal nEndRec As Integer, _
                                                          ByVal oDP As CNSDPBase, _
                                                          ByVal oSignals As CSignalsBase, _
                                                          ByVal oIndicators As CIndicatorLibBase, _
                                                          ByVal nIndex As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            '  Return an array of one element per measurement parameter
            '  required by the signal
            CalculateSystemMeasurements = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
End Class
