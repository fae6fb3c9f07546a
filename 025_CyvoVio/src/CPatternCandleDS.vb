' Finds bullish and bearish doji star candles and draws them on the price chart. Each candle is
' judged against the direction of a point-and-figure chart built from the two user parameters.
' FindPatterns and FindAllPatterns follow the same steps. They build the point-and-figure
' parameter array and ask the data provider for that calculation. They read its columns and boxes
' and map them onto per-bar direction arrays through PnFToBar. Then, for each bar that passes the
' source-bar check, they measure the candle and hand it to the two-bar bullish and bearish tests,
' which share the same data, result and count arguments. PlotAllPatterns depends on
' FindAllPatterns. PlotSpecificPattern draws a single result.
Imports ZenveLor

Public Class CPatternCandleDS
    Inherits CPatternBase

    ''' <summary>
    ''' Registers the pattern's name, code and description with the base class, along with its
    ''' display slots, parameters, measurement names and default strength tables.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Doji Star", "DS", "Bullish and bearish doji stars. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Slot order matters to the plot routines: they use index 1 (Bullish) when a pattern's
        ' direction is enuLong and index 0 (Bearish) for any other direction, to pick line colour,
        ' style and width.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Box Size is a float that defaults to 1, and Reversal is an integer that defaults to 3.
        ' Both end up in mafParamValue(0) and mafParamValue(1), which ValidParameters and the
        ' pattern searches read.
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        ' Four measurement names are registered here, but CalculateSystemMeasurements returns no
        ' values for any of them.
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        ' Two parallel arrays of five entries each: every integer entry is 5, paired with Single
        ' values stepping 0, 2, 4, 6, 8.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' Both parameters must be strictly positive. For example, box 0.5 with reversal 3 passes,
    ''' while box 0 or reversal -1 fails and sets the error text. VB's And evaluates both
    ''' comparisons, with no short-circuit.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sTrace As String

        sTrace = String.Empty

        ' The same guard wraps every member: an exception is caught only when
        ' FilterNativeException, given the native exception pointers, returns True. It can fill
        ' sTrace, which is appended to the logged stack. Any other exception propagates to the
        ' caller.
        Try
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            ' When an exception is caught and logged, the function falls through with its default
            ' result, False, and sErrorDescription is left unchanged.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function


    Default Public Overrides ReadOnly Property PatternDescription(sKey As String) As String
        Get
            Dim sTrace As String

            sTrace = String.Empty

            Try
                ' Looks up the description in the shared pattern utilities, keyed directly by
                ' sKey.
                PatternDescription = modPatternUtils.GetDescription(sKey)

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(sCode As String) As String
        Dim sTrace As String

        sTrace = String.Empty

        Try
            ' The same fixed text comes back whatever code is passed.
            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Dim sTrace As String

        sTrace = String.Empty

        Try
            ' Only one code, "All", is published, so callers cannot ask for the bullish and
            ' bearish variants separately.
            GetAllPatternCodes = New String() {"All"}

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(sKey As String) As String
        Dim sTrace As String

        sTrace = String.Empty

        Try
            ' A key maps to the identical string as its code, which is consistent with the single
            ' "All" code above.
            GetPatternCodeFromKey = sKey

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Searches records from max(nStartRec, 5) up to nEndRec, inclusive, and returns the result
    ''' array the two-bar tests were given. On an early exit or a caught exception it returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sTrace As String
        Dim atData() As TypePatternData
        Dim atResults() As TypePatternResult
        Dim aatPnF()() As Single
        Dim nCount As Integer
        Dim anColumnIndex() As Integer
        Dim anDirection() As enuDirection
        Dim anBoxNumInCol() As Integer
        Dim aoBox() As CPNFBox
        Dim aoColumn() As CPNFColumn
        Dim nNumBoxes As Integer
        Dim nNumColumns As Integer
        Dim scHigh As Single
        Dim scLow As Single
        Dim scOpen As Single
        Dim scClose As Single
        Dim scHighOpenDiff As Single
        Dim scCloseLowDiff As Single
        Dim scHighCloseDiff As Single
        Dim scOpenLowDiff As Single
        Dim scLowCloseDiff As Single
        Dim scBodySize As Single
        Dim scCandleRange As Single
        Dim oDPLocal As COTDPBase
        Dim oPnFCalc As CCalculationsBase
        Dim i As Integer
        Dim afPnFParams() As Single

        sTrace = String.Empty

        Try
            '================================================================================
            ReDim afPnFParams(3)

            'Last DSR *must be* 2 for a Double shadow
            afPnFParams(0) = 2        'last DS <maf1>
            '-----
            afPnFParams(1) = mafParamValue(0)            'PF scale <maf2>
            '-----
            afPnFParams(2) = CInt(mafParamValue(1))   'ATR Period <maf3>
            '-----
            afPnFParams(3) = mnNumBarsToRun

            ' The provider is assigned to a COTDPBase variable because ArrTBO and GetDPCalculation
            ' are used through that type, so the object passed in must be of that type.
            oDPLocal = oDP
            ' The four-element array is passed as the calculation parameters: a fixed 2, the box
            ' size, the reversal rounded by CInt (3.6 becomes 4, and 2.5 becomes 2 under banker's
            ' rounding), and mnNumBarsToRun.
            oPnFCalc = oDPLocal.GetDPCalculation((enuDPCalculationType.enuDPCalculationTypePointAndFigure), enuTerm.enuTermShort, afPnFParams)

            'Access to the figures - the biggest responsibility here is to follow duplications rule correctly
            oPnFCalc.PointAndFigureData(aoColumn, nNumColumns, aoBox, nNumBoxes, aatPnF)
            ' Exits only when both counts are zero, so a chart with columns but no boxes, or the
            ' reverse, still goes on. The function then returns Nothing, not an empty array.
            If nNumColumns = 0 And nNumBoxes = 0 Then Exit Function 'Nothing to be done

            If oDP Is Nothing Then Exit Function
            ' An empty provider also ends the search with a Nothing result.
            If oDP.NumRec = 0 Then Exit Function    'Nothing to be done


            'This subroutine only does all the filling needed - of arrays:
            '- anDirection
            '- anBoxNumInCol
            '- anColumnIndex
            PnFToBar(anDirection, anBoxNumInCol, anColumnIndex, aoColumn, aoBox, 0, nEndRec)

            ' Starting at 5 or later keeps i - 5 a valid index for the ArrTBO look-back below. For
            ' example, nStartRec = 2 starts at 5, while nStartRec = 10 starts at 10. If nEndRec is
            ' below the start, no bar is tested.
            For i = Math.Max(nStartRec, 5) To nEndRec
                ' Example: ArrTBO(12) = 40 and ArrTBO(7) = 36 gives 4, so bar 12 is tested.
                ' ArrTBO(12) = 40 and ArrTBO(7) = 30 gives 10, so it is skipped.
                If oDPLocal.ArrTBO(i) - oDPLocal.ArrTBO(i - 5) <= 5 Then 'Only if source rangebars that make one PnF bar are 5 or less.
                    '-----------------------------------------------------------------------
                    'Any code here will be PnF-bar driven (prepare for lots of nested conditionals for realtime versions)
                    'OK for back testing
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow _
                        , scCandleRange, scHighCloseDiff, scHighOpenDiff _
                        , scHigh, scLow, scOpen, scClose, scCloseLowDiff _
                        , scOpenLowDiff, scLowCloseDiff, scBodySize, i)

                    ' Receives the bar index, the provider, the per-bar directions from PnFToBar
                    ' and six of the candle values just measured for bar i. The high, low, body
                    ' size and the remaining differences are computed but not passed. The same
                    ' atData, atResults and nCount go to every call on every bar.
                    TwoBarBullishPatterns(i, oDP, anDirection, scCandleRange _
                , scOpenLowDiff _
                , scOpen, scHighCloseDiff _
                , scLowCloseDiff, scClose _
                , msName, NumMeasurements _
                , enuCandleType.DojiStarBull, atData, atResults, nCount, False)

                    ' Runs after the bullish test on the same bar with identical measurements, so
                    ' for any bar a bullish entry is attempted before a bearish one.
                    TwoBarBearishPatterns(i, oDP, anDirection, scCandleRange _
                , scOpenLowDiff _
                , scOpen, scHighCloseDiff _
                , scLowCloseDiff, scClose _
                , msName, NumMeasurements _
                , enuCandleType.DojiStarBear, atData, atResults, nCount, False)

                End If
            Next i

            ' This array is returned as it stands after the loop, so the contents depend entirely
            ' on what the two-bar tests did with atResults.
            FindPatterns = atResults
            '-----------------------------------------------------------------------

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as FindPatterns, but over the whole series, from record 5 to NumRec - 1. It
    ''' returns the pattern data array rather than the result array, and returns Nothing on an early
    ''' exit or a caught exception.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sTrace As String
        Dim atData() As TypePatternData
        Dim atResults() As TypePatternResult
        Dim aatPnF()() As Single
        Dim nCount As Integer
        Dim anColumnIndex() As Integer
        Dim anDirection() As enuDirection
        Dim anBoxNumInCol() As Integer
        Dim aoBox() As CPNFBox
        Dim aoColumn() As CPNFColumn
        Dim nNumBoxes As Integer
        Dim nNumColumns As Integer
        Dim scHigh As Single
        Dim scLow As Single
        Dim scOpen As Single
        Dim scClose As Single
        Dim scHighOpenDiff As Single
        Dim scCloseLowDiff As Single
        Dim scHighCloseDiff As Single
        Dim scOpenLowDiff As Single
        Dim scLowCloseDiff As Single
        Dim scBodySize As Single
        Dim scCandleRange As Single
        Dim oDPLocal As COTDPBase
        Dim oPnFCalc As CCalculationsBase
        Dim i As Integer
        Dim afPnFParams() As Single

        sTrace = String.Empty

        Try
            'Plot all patterns from the beginning to the end
            '================================================================================
            ReDim afPnFParams(3)

            'Last DSR *must be* 2 for a Double shadow
            afPnFParams(0) = 2        'last DS <maf1>
            '-----
            afPnFParams(1) = mafParamValue(0)            'PF scale <maf2>
            '-----
            afPnFParams(2) = CInt(mafParamValue(1))   'ATR Period <maf3>
            '-----
            afPnFParams(3) = mnNumBarsToRun

            oDPLocal = oDP
            ' Built from the same parameter array as in FindPatterns, so both searches see the
            ' same point-and-figure chart for the same settings.
            oPnFCalc = oDPLocal.GetDPCalculation((enuDPCalculationType.enuDPCalculationTypePointAndFigure), enuTerm.enuTermShort, afPnFParams)

            'Access to the figures - the biggest responsibility here is to follow duplications rule correctly
            oPnFCalc.PointAndFigureData(aoColumn, nNumColumns, aoBox, nNumBoxes, aatPnF)
            ' The same rule applies as in FindPatterns: the search stops only when both the column
            ' count and the box count are zero.
            If nNumColumns = 0 And nNumBoxes = 0 Then Exit Function 'Nothing to be done

            If oDP Is Nothing Then Exit Function
            If oDP.NumRec = 0 Then Exit Function    'Nothing to be done


            'This subroutine only does all the filling needed - of arrays:
            '- anDirection
            '- anBoxNumInCol
            '- anColumnIndex
            PnFToBar(anDirection, anBoxNumInCol, anColumnIndex, aoColumn, aoBox, 0, oDP.NumRec - 1)

            ' Records 0 to 4 are never tested because of the five-bar look-back. When NumRec is 5
            ' or less, the loop body never runs.
            For i = 5 To oDP.NumRec - 1

                ' The same five-record ArrTBO window check used in FindPatterns decides which bars
                ' are measured and tested.
                If oDPLocal.ArrTBO(i) - oDPLocal.ArrTBO(i - 5) <= 5 Then 'Only if source rangebars that make one PnF bar are 5 or less.
                    '-----------------------------------------------------------------------
                    'Any code here will be PnF-bar driven (prepare for lots of nested conditionals for realtime versions)
                    'OK for back testing
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow _
                        , scCandleRange, scHighCloseDiff, scHighOpenDiff _
                        , scHigh, scLow, scOpen, scClose, scCloseLowDiff _
                        , scOpenLowDiff, scLowCloseDiff, scBodySize, i)

                    ' Shares atData, atResults and nCount with the bearish call below across the
                    ' whole loop, exactly as in FindPatterns.
                    TwoBarBullishPatterns(i, oDP, anDirection, scCandleRange _
                , scOpenLowDiff _
                , scOpen, scHighCloseDiff _
                , scLowCloseDiff, scClose _
                , msName, NumMeasurements _
                , enuCandleType.DojiStarBull, atData, atResults, nCount, False)

                    ' Marks bearish candidates with DojiStarBear, on the same bar and with the
                    ' same measured values as the bullish call above.
                    TwoBarBearishPatterns(i, oDP, anDirection, scCandleRange _
                , scOpenLowDiff _
                , scOpen, scHighCloseDiff _
                , scLowCloseDiff, scClose _
                , msName, NumMeasurements _
                , enuCandleType.DojiStarBear, atData, atResults, nCount, False)

                End If

            Next i

            ' The data array returned here is what PlotAllPatterns iterates over.
            FindAllPatterns = atData
            '-----------------------------------------------------------------------

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Draws every pattern from FindAllPatterns as a rectangle that spans each pattern's records,
    ''' from the lowest low to the highest high.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sTrace As String
        Dim atData() As CPatternBase.TypePatternData
        Dim nBullBearInd As Integer
        Dim nHigh As Single
        Dim nLow As Single
        Dim nHighBar As Integer
        Dim nLowBar As Integer
        Dim i As Integer

        sTrace = String.Empty

        Try
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub 'Nothing to be done

            ' Re-runs the full search on every call, and nothing is cached between plots.
            atData = Me.FindAllPatterns(oDP, oIndicatorLib)

            ' Covers both a search that exited early and one whose exception was caught, since
            ' both return Nothing.
            If atData Is Nothing Then Exit Sub
            If atData.Length = 0 Then Exit Sub 'No pattern in range

            For i = 0 To atData.Length - 1 'Keep within the array bounds
                ' IIf evaluates both branches and returns an Object, which CInt turns into 1 for
                ' enuLong and 0 for anything else. That value selects the Bullish or Bearish
                ' display slot.
                nBullBearInd = CInt(IIf(atData(i).nDirection = enuSignalSign.enuLong, 1, 0))
                ' Fills nLow and nHigh with the price extremes over the pattern's own start and
                ' end records, which set the rectangle's vertical bounds. The bar positions of the
                ' extremes are not used.
                GetExtremes(oDP, atData(i).nStartRec, atData(i).nEndRec, nLow, nHigh, nHighBar, nLowBar)
                ' Colour, style and width all change with direction, as in PlotSpecificPattern.
                oPlot.PlotPriceEngulfRect(atData(i).nStartRec, atData(i).nEndRec, nHigh, nLow, manLineColor(nBullBearInd), manLineStyle(nBullBearInd), manLineWidth(nBullBearInd))
            Next i

            '-----------------------------------------------------------------------

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one rectangle. Only the direction is taken from tResult, while the record span comes
    ''' from the nStartRec and nEndRec arguments.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sTrace As String
        Dim nBullBearInd As Integer
        Dim nHigh As Single
        Dim nLow As Single
        Dim nHighBar As Integer
        Dim nLowBar As Integer

        sTrace = String.Empty

        Try
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub 'Nothing to be done

            ' Maps enuLong to slot 1 (Bullish) and any other direction to slot 0 (Bearish),
            ' matching PlotAllPatterns.
            nBullBearInd = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0))
            ' The rectangle's height comes from the lowest low and highest high between the two
            ' given records.
            GetExtremes(oDP, nStartRec, nEndRec, nLow, nHigh, nHighBar, nLowBar)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, nHigh, nLow, manLineColor(nBullBearInd), manLineStyle(nBullBearInd), manLineWidth(nBullBearInd))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports False for every index, including ones beyond the two registered parameters.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sTrace As String

            sTrace = String.Empty

            Try
                ParameterEditable = False

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for every range, provider and index.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sTrace As String

        sTrace = String.Empty

        Try
            CalculateSystemMeasurements = Nothing  'No system measurements here

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

End Class
