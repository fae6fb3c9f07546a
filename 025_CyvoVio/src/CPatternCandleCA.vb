' Detects bullish and bearish counterattack candle pairs and hands the two-bar tests the per-bar
' direction of a point-and-figure chart built from the box size and reversal parameters. Both
' finders follow the same path: set up and run the point-and-figure calculation, turn its columns
' and boxes into a per-bar direction array with PnFToBar, then walk the bars, measure each candle
' and pass the measurements to the shared bullish and bearish two-bar tests. FindPatterns returns
' result records for a given record range. FindAllPatterns scans the whole series and returns
' pattern data, which PlotAllPatterns draws as price rectangles. The remaining overrides return
' fixed answers.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternCandleCA : Inherits CPatternBase

    ''' <summary>
    ''' Registers the name, code and description, and two display slots ordered Bearish then
    ''' Bullish. It sets two parameters, box size as a float and reversal as an integer, with
    ''' defaults 1 and 3, plus four measurement names and the default strength settings. The display
    ''' order matters because the plot methods index the line colour, style and width arrays with 0
    ''' for bearish and 1 for bullish.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Counterattack", "CA", "Bullish and bearish counterattack lines. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub


    ''' <summary>
    ''' Accepts the set only when box size and reversal are both above zero. With the defaults 1 and
    ''' 3 it returns True; a box size of 0 sets the error text and returns False. If an exception is
    ''' caught and logged, the function ends with its default value, False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException returns True, which also fills sNativeInfo
            ' so the native details can follow the managed stack trace in the log. An exception
            ' the filter rejects propagates to the caller. Every method in the class uses this
            ' same handler.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Default property, so indexing an instance by key returns GetDescription(sKey). After a
    ''' logged exception it returns Nothing.
    ''' </summary>
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                PatternDescription = GetDescription(sKey)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            PatternDescriptionFromCode = "Dummy Description"
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Reports the single code "All"; bullish and bearish results are not listed here as separate
    ''' codes.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty
        Try
            GetAllPatternCodes = New String() {"All"}
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Keys and codes are treated as identical, so the key comes back unchanged.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            GetPatternCodeFromKey = sKey
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Scans records nStartRec to nEndRec and returns the result array the two-bar tests were
    ''' given. It returns Nothing when the point-and-figure calculation yields neither columns nor
    ''' boxes, or when the data provider is empty.
    ''' </summary>
    Public Overrides Function FindPatterns( _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oIndicatorLib As CIndicatorLibBase, _
                                    ByVal atPrevResults() As TypePatternResult, _
                                    ByVal nStartRec As Integer, _
                                    ByVal nEndRec As Integer _
                                    ) As TypePatternResult()
        Dim sNativeInfo As String = String.Empty

        Dim afOpen() As Single
        Dim afClose() As Single
        Dim afHi() As Single
        Dim afLo() As Single

        Dim adirSig() As enuDirection

        Dim afBody1 As Single, afBody1Min As Single, afBody1Max As Single
        Dim afBody0 As Single, afBody0Min As Single, afBody0Max As Single
        Dim afWickT1 As Single, afWickB1 As Single
        Dim afWickT0 As Single, afWickB0 As Single
        Dim afBodyAvg As Single

        Dim nIndex As Integer
        Dim nNumResults As Integer
        Dim atPatternData() As TypePatternData
        Dim atPatternResults() As TypePatternResult

        ' Four-slot block for the point-and-figure calculation: slot 1 holds the box size, slot 2
        ' the reversal and slot 3 the bar count to run, while slot 0 is a fixed value.
        Dim afBOIPnFParams(3) As Single
        Dim objCalc As CCalculationsBase
        Dim objOTDP As COTDPBase
        Dim anBOIIndex() As Integer
        Dim anBOI() As Integer
        Dim atPnFData() As CPNFColumn
        Dim atPnFBOI() As CPNFBox
        Dim aatPnFBOIEvents()() As Single
        Dim nNumPnFData As Integer
        Dim nNumPnFBOI As Integer

        Try
            'set up boi params
            afBOIPnFParams(0) = 2
            afBOIPnFParams(1) = mafParamValue(0)
            ' CInt rounds the reversal to a whole number before it is stored back in the Single
            ' array, so 3.6 becomes 4.
            afBOIPnFParams(2) = CInt(mafParamValue(1))
            afBOIPnFParams(3) = mnNumBarsToRun

            ' The CNSDPBase argument is used as a COTDPBase for the calculation and for the ArrTBO
            ' lookups, so the provider passed in must be of that kind or the assignment throws.
            objOTDP = oDP
            objCalc = objOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, 1, afBOIPnFParams)

            ' Fills the column array, the box array, their counts and the box event table through
            ' its arguments; only the columns and boxes are passed on below.
            objCalc.PointAndFigureData(atPnFData, nNumPnFData, atPnFBOI, nNumPnFBOI, aatPnFBOIEvents)
            ' Stops early, returning Nothing, only when both counts are zero; if just one of them
            ' is zero, the scan still goes ahead.
            If nNumPnFData = 0 And nNumPnFBOI = 0 Then
                Exit Function
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Function
            End If

            'convert Pnf data to bar data
            Call PnFToBar(adirSig, anBOIIndex, anBOI, atPnFData, atPnFBOI, 0, nEndRec)
            ' The lower bound of 5 keeps nIndex - 5 a valid index for the ArrTBO look-back, so
            ' with nStartRec = 2 the scan begins at 5 and compares ArrTBO(5) with ArrTBO(0). The
            ' direction array filled just above is built from record 0, not from nStartRec, up to
            ' nEndRec.
            For nIndex = Math.Max(nStartRec, 5) To nEndRec
                ' Only bars where ArrTBO has risen by at most 5 over the last five bars are
                ' tested. For example, values 12 and 8 give 4 and the bar is tested, while 15 and
                ' 8 give 7 and the bar is skipped.
                If (objOTDP.ArrTBO(nIndex) - objOTDP.ArrTBO(nIndex - 5)) <= 5 Then

                    ' The measurement variables below are passed in a mixed positional order, such
                    ' as afBody0Min right after afBody1 and afBody1Max near the end. The call in
                    ' FindAllPatterns uses the same order, so a change to one call must be
                    ' mirrored in the other.
                    afOpen = oDP.ArrOpen()
                    afClose = oDP.ArrClose()
                    afHi = oDP.ArrHigh()
                    afLo = oDP.ArrLow()
                    'get barO-H-L-C values for the current bar
                    Call CandleMeasurements(afOpen, afClose, afHi, afLo, _
                                            afBody1, afBody0Min, _
                                            afWickT1, afWickB1, afWickT0, _
                                            afBody1Min, afBody0Max, _
                                            afWickB0, _
                                            afBody0, afBody1Max, _
                                            afBodyAvg, _
                                            nIndex)

                    ' Runs the bullish test first and then the bearish test at the same bar. Both
                    ' receive the same measurements, direction array, pattern-data and result
                    ' arrays and result counter; only the candle type differs.
                    Call TwoBarBullishPatterns(nIndex, _
                                            oDP, _
                                            adirSig, _
                                            afBody1, afBody0, _
                                            afBody1Min, afBody0Min, _
                                            afBody1Max, afBody0Max, _
                                            msName, _
                                            NumMeasurements, _
                                            enuCandleType.CounterAttackBull, _
                                            atPatternData, atPatternResults, _
                                            nNumResults, _
                                            False)
                    Call TwoBarBearishPatterns( _
                                            nIndex, _
                                            oDP, _
                                            adirSig, _
                                            afBody1, afBody0, _
                                            afBody1Min, afBody0Min, _
                                            afBody1Max, afBody0Max, _
                                            msName, _
                                            NumMeasurements, _
                                            enuCandleType.CounterAttackBear, _
                                            atPatternData, atPatternResults, _
                                            nNumResults, _
                                            False)
                End If

            Next

            ' Returns the result array, whereas FindAllPatterns returns the pattern-data array
            ' from the same calls.
            FindPatterns = atPatternResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Runs the same pipeline as FindPatterns, but over the whole series and returning the
    ''' pattern-data array. It returns Nothing on the same early exits.
    ''' </summary>
    Public Overrides Function FindAllPatterns( _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oIndicatorLib As CIndicatorLibBase _
                                    ) As TypePatternData()
        Dim sNativeInfo As String = String.Empty

        Dim afOpen() As Single
        Dim afClose() As Single
        Dim afHi() As Single
        Dim afLo() As Single

        Dim adirSig() As enuDirection

        Dim afBody1 As Single, afBody1Min As Single, afBody1Max As Single
        Dim afBody0 As Single, afBody0Min As Single, afBody0Max As Single
        Dim afWickT1 As Single, afWickB1 As Single
        Dim afWickT0 As Single, afWickB0 As Single
        Dim afBodyAvg As Single

        Dim nIndex As Integer
        Dim nNumResults As Integer
        Dim atPatternData() As TypePatternData
        Dim atPatternResults() As TypePatternResult

        Dim afBOIPnFParams(3) As Single
        Dim objCalc As CCalculationsBase
        Dim objOTDP As COTDPBase
        Dim anBOIIndex() As Integer
        Dim anBOI() As Integer
        Dim atPnFData() As CPNFColumn
        Dim atPnFBOI() As CPNFBox
        Dim aatPnFBOIEvents()() As Single
        Dim nNumPnFData As Integer
        Dim nNumPnFBOI As Integer

        Try
            'set up boi params
            afBOIPnFParams(0) = 2
            afBOIPnFParams(1) = mafParamValue(0)
            afBOIPnFParams(2) = CInt(mafParamValue(1))
            afBOIPnFParams(3) = mnNumBarsToRun

            objOTDP = oDP
            objCalc = objOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, 1, afBOIPnFParams)

            objCalc.PointAndFigureData(atPnFData, nNumPnFData, atPnFBOI, nNumPnFBOI, aatPnFBOIEvents)
            If nNumPnFData = 0 And nNumPnFBOI = 0 Then
                Exit Function
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Function
            End If

            'convert Pnf data to bar data
            Call PnFToBar(adirSig, anBOIIndex, anBOI, atPnFData, atPnFBOI, 0, oDP.NumRec - 1)
            ' The fixed start at 5 keeps the five-bar ArrTBO look-back in range, so a series of
            ' five or fewer records runs no iterations at all.
            For nIndex = 5 To oDP.NumRec - 1
                If (objOTDP.ArrTBO(nIndex) - objOTDP.ArrTBO(nIndex - 5)) <= 5 Then
                    afOpen = oDP.ArrOpen()
                    afClose = oDP.ArrClose()
                    afHi = oDP.ArrHigh()
                    afLo = oDP.ArrLow()
                    'get bar O-H-L-C values for the current bar
                    Call CandleMeasurements(afOpen, afClose, afHi, afLo, _
                                            afBody1, afBody0Min, _
                                            afWickT1, afWickB1, afWickT0, _
                                            afBody1Min, afBody0Max, _
                                            afWickB0, _
                                            afBody0, afBody1Max, _
                                            afBodyAvg, _
                                            nIndex)

                    Call TwoBarBullishPatterns(nIndex, _
                                            oDP, _
                                            adirSig, _
                                            afBody1, afBody0, _
                                            afBody1Min, afBody0Min, _
                                            afBody1Max, afBody0Max, _
                                            msName, _
                                            NumMeasurements, _
                                            enuCandleType.CounterAttackBull, _
                                            atPatternData, atPatternResults, _
                                            nNumResults, _
                                            False)
                    Call TwoBarBearishPatterns( _
                                            nIndex, _
                                            oDP, _
                                            adirSig, _
                                            afBody1, afBody0, _
                                            afBody1Min, afBody0Min, _
                                            afBody1Max, afBody0Max, _
                                            msName, _
                                            NumMeasurements, _
                                            enuCandleType.CounterAttackBear, _
                                            atPatternData, atPatternResults, _
                                            nNumResults, _
                                            False)
                End If

            Next

            ' This array is what PlotAllPatterns reads for each pattern's start record, end record
            ' and direction.
            FindAllPatterns = atPatternData
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Draws one rectangle per pattern found across the whole series. Each rectangle spans the
    ''' pattern's records and the high and low that GetExtremes reports for them.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns( _
                                   ByVal oDP As CNSDPBase, _
                                   ByVal oIndicatorLib As CIndicatorLibBase, _
                                   ByVal oPlot As CSystemPlotBase _
                                   )
        Dim sNativeInfo As String = String.Empty

        Dim nDir As Integer
        Dim sngLo As Single
        Dim sngHi As Single
        Dim nLoIndex As Integer
        Dim nHiIndex As Integer
        Dim atPattern() As TypePatternData
        Dim nIndex As Integer

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            ' Recomputes every pattern on each call rather than reusing earlier results.
            atPattern = FindAllPatterns(oDP, oIndicatorLib)

            ' FindAllPatterns returns Nothing on its early exits, so both the Nothing case and the
            ' empty case end the plot without drawing anything.
            If atPattern Is Nothing Then Exit Sub
            If atPattern.Length = 0 Then Exit Sub

            For nIndex = 0 To atPattern.Length - 1
                ' Maps enuLong to 1 and every other sign to 0, which selects the Bullish or
                ' Bearish display slot. IIf returns Object, hence the CInt.
                nDir = CInt(IIf(atPattern(nIndex).nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))
                Call GetExtremes(oDP, atPattern(nIndex).nStartRec, atPattern(nIndex).nEndRec, sngHi, sngLo, nHiIndex, nLoIndex)
                ' Color, style and width all depend on direction, as in PlotSpecificPattern.
                oPlot.PlotPriceEngulfRect(atPattern(nIndex).nStartRec, atPattern(nIndex).nEndRec, sngLo, sngHi, manLineColor(nDir), manLineStyle(nDir), manLineWidth(nDir))
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ''' <summary>
    ''' Draws one found pattern. Only tResult.nDirection is read from the result; the rectangle's
    ''' span comes from the nStartRec and nEndRec arguments.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern( _
                                     ByVal oDP As CNSDPBase, _
                                     ByVal oIndicatorLib As CIndicatorLibBase, _
                                     ByVal oPlot As CSystemPlotBase, _
                                     ByVal tResult As CPatternBase.TypePatternResult, _
                                     ByVal nStartRec As Integer, _
                                     ByVal nEndRec As Integer _
                                     )

        Dim sNativeInfo As String = String.Empty

        Dim nDir As Integer
        Dim sngLo As Single
        Dim sngHi As Single
        Dim nLoIndex As Integer
        Dim nHiIndex As Integer

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            nDir = CInt(IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0))
            ' The high and low that GetExtremes fills for the range become the rectangle's top and
            ' bottom.
            Call GetExtremes(oDP, nStartRec, nEndRec, sngHi, sngLo, nHiIndex, nLoIndex)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, sngLo, sngHi, manLineColor(nDir), manLineStyle(nDir), manLineWidth(nDir))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' No parameter is reported as editable, whatever the index.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ParameterEditable = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing on every call, so no values are produced for the four measurement names
    ''' registered in the constructor.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements( _
                                        ByVal nStartRec As Integer, _
                                        ByVal nEndRec As Integer, _
                                        ByVal oDP As CNSDPBase, _
                                        ByVal oSignals As CSignalsBase, _
                                        ByVal oIndicators As CIndicatorLibBase, _
                                        ByVal nIndex As Integer _
                                        ) As Single()
        Dim sNativeInfo As String = String.Empty
        Try
            CalculateSystemMeasurements = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
