Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Pattern plug-in that looks for three-bar bullish and bearish candle patterns, but only at
''' records that pass a point-and-figure and ArrTBO check. It reports the matches and draws one
''' rectangle around each, with the colour chosen by the signal direction.
''' </summary>
Public Class CPatternCandleTI
  Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Three Inside", "TI", "Three inside up (bullish) and three inside down (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

  ''' <summary>
  ''' This routine should only return a True result if the specified parameters are appropriate
  ''' for the pattern. For example, if the number of parameters is correct and the parameter
  ''' values are correct. It is also suggested to set a more detailed error description, in case
  ''' the parameters are not acceptable.
  ''' </summary>
  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    ' It is declared outside the Try so the exception filter and the Catch can both reach it.
    Dim sSourceData As String
    Try
      sSourceData = String.Empty

      ' And checks both values, so both parameters must be greater than zero. A zero or negative
      ' value in either one fails. sErrorDescription is only written on failure and is left
      ' unchanged on success.
      If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
        ValidParameters = True
      Else
        sErrorDescription = "Not all parameters are set!"
        ValidParameters = False
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      ' The exception filter decides whether this Catch runs at all. When it does, the error is
      ' logged and the function ends with the default value of its return type, which is False or
      ' Nothing.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

  ''' <summary>
  ''' A more detailed description of the pattern using the specified key (retrieve different
  ''' strings for different languages).
  ''' </summary>
  Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
    Get
      Dim sSourceData As String
      Try
        sSourceData = String.Empty

        PatternDescription = modPatternUtils.GetDescription(sKey)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns a pattern description using the specified pattern code.
  ''' </summary>
  Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
    Dim sSourceData As String
    Try
      sSourceData = String.Empty

      ' The same text is returned whatever sCode is passed.
      PatternDescriptionFromCode = "Dummy Description"

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

  ''' <summary>
  ''' Returns a list of all available pattern codes.
  ''' </summary>
  Public Overrides Function GetAllPatternCodes() As String()
    Dim sSourceData As String
    Try
      sSourceData = String.Empty

      ' Only one code, "All", is offered.
      GetAllPatternCodes = New String() {"All"}

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

  ''' <summary>
  ''' Return a pattern code using the specified key.
  ''' </summary>
  Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
    Dim sSourceData As String
    Try
      sSourceData = String.Empty

      ' The key is returned unchanged as the pattern code.
      GetPatternCodeFromKey = sKey

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

  ''' <summary>
  ''' Find patterns in the specified range, from the larger of nStartRec and 5 up to nEndRec.
  ''' </summary>
  ''' <param name="oDP">Data to look in.</param>
  ''' <param name="oIndicatorLib">Any indicators that are to be used in the calculations
  ''' to find patterns.</param>
  ''' <param name="atPrevResults">Previously calculated results, if any.</param>
  ''' <param name="nStartRec">Starting record to look from.</param>
  ''' <param name="nEndRec">Ending record to look till.</param>
  ''' <returns>Return array of pattern results according to the found patterns.</returns>
  Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
                                          ByVal oIndicatorLib As CIndicatorLibBase, _
                                          ByVal atPrevResults() As TypePatternResult, _
                                          ByVal nStartRec As Integer, _
                                          ByVal nEndRec As Integer) As TypePatternResult()
    Dim sSourceData As String
    Try
      sSourceData = String.Empty

      ' Holds four point-and-figure inputs: the fixed 2, parameter 0, parameter 1 and
      ' mnNumBarsToRun. CInt rounds parameter 1 to the nearest whole number, with halves going to
      ' the even neighbour, so 2.5 becomes 2 and 3.5 becomes 4.
      Dim daParamForPnF() As Single = New Single(3) {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}
      Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
      Dim oPnFCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermLong, daParamForPnF)
      Dim aVolume()() As Single
      Dim aPnFColumns() As CPNFColumn
      Dim abPnFBox() As CPNFBox
      Dim havNumBoxes As Integer
      Dim havNumColumns As Integer

      oPnFCalc.PointAndFigureData(aPnFColumns, havNumColumns, abPnFBox, havNumBoxes, aVolume)
      ' And checks both sides, so this returns Nothing only when there are no columns and no
      ' boxes. If either count is non-zero, the scan continues.
      If havNumColumns = 0 And havNumBoxes = 0 Then Return Nothing

      If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing

      Dim atDirection() As enuDirection
      Dim anColumnNum() As Integer
      Dim anUnitNum() As Integer
      '*** Retrieves information on each PnF Box related to which point on the original DP it belongs to. ***
      PnFToBar(atDirection, anColumnNum, anUnitNum, aPnFColumns, abPnFBox, 0, nEndRec)

      Dim afOpen() As Single
      Dim afClose() As Single
      Dim afHigh() As Single
      Dim afLow() As Single
      Dim fBodyTopCurrent As Single
      Dim fBodyTopPrior As Single
      Dim fBodyTopPrior2 As Single
      Dim fBodyLengthCurrent As Single
      Dim fBodyLengthPrior As Single
      Dim fBodyLengthPrior2 As Single
      Dim fLongGapsCurrent As Single
      Dim fLongGapsPrior As Single
      Dim fLongGapsPrior2 As Single
      Dim fShortGapsCurrent As Single
      Dim fShortGapsPrior As Single
      Dim atPatternData() As CPatternBase.TypePatternData
      Dim atPatternResult() As CPatternBase.TypePatternResult
      Dim nNumDescriptions As Integer

      ' The loop starts no lower than 5 because the check below reads record nRec - 5. With
      ' nStartRec = 2 the first record checked is 5. If nEndRec is below that start, the loop does
      ' not run and Nothing is returned.
      For nRec As Integer = Math.Max(nStartRec, 5) To nEndRec

        ' A record is checked only when ArrTBO has grown by at most 5 over the last five records.
        ' For example, 107 at nRec and 103 at nRec - 5 gives 4, so that record is checked.
        If oOTDP.ArrTBO(nRec) - oOTDP.ArrTBO(nRec - 5) <= 5 Then

          'Retrieves all candles in the selected data server object.
          afOpen = oDP.ArrOpen
          afClose = oDP.ArrClose
          afHigh = oDP.ArrHigh
          afLow = oDP.ArrLow
          'Retrieves measurements for a candle.
          CandleMeasurements(afOpen, afClose, afHigh, afLow, fBodyTopCurrent, fBodyLengthPrior, fLongGapsPrior2, fBodyTopPrior, _
                            fBodyLengthPrior2, fBodyLengthCurrent, fLongGapsCurrent, fShortGapsCurrent, fBodyTopPrior2, _
                            fLongGapsPrior, fShortGapsPrior, nRec)
          ' The bullish and bearish checks receive the same atPatternData, atPatternResult and
          ' nNumDescriptions. No other statement here assigns these variables, so everything
          ' returned below comes from these calls, across every record checked.
          ThreeBarBullishPatterns(nRec, oDP, atDirection, fBodyTopCurrent, fBodyTopPrior2, fBodyLengthCurrent, _
                                  fBodyLengthPrior, fLongGapsCurrent, fLongGapsPrior2, fShortGapsCurrent, msName, _
                                  NumMeasurements, modPatternUtils.enuCandleType.ThreeInsideUp, atPatternData, atPatternResult, nNumDescriptions, False)
          ThreeBarBearishPatterns(nRec, oDP, atDirection, fBodyTopCurrent, fBodyTopPrior2, fBodyLengthCurrent, _
                                    fBodyLengthPrior, fLongGapsCurrent, fLongGapsPrior2, fShortGapsCurrent, msName, _
                                    NumMeasurements, modPatternUtils.enuCandleType.ThreeInsideDown, atPatternData, atPatternResult, nNumDescriptions, False)
        End If

      Next

      ' If neither call ever assigned atPatternResult, the array is still unassigned, so Nothing
      ' is returned.
      Return atPatternResult

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

  ''' <summary>
  ''' Finds all patterns in the specified data records.
  ''' </summary>
  ''' <param name="oDP">Data to look in.</param>
  ''' <param name="oIndicatorLib">Any indicators that are to be used in the calculations
  ''' to find patterns.</param>
  ''' <returns>Returns array of patterns that were found in the specified data records.</returns>
  Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
    Dim sSourceData As String

    Try
      sSourceData = String.Empty

      ' Uses the same point-and-figure inputs as FindPatterns, so both methods produce the same
      ' reading for the same parameters.
      Dim daParamForPnF() As Single = New Single(3) {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}
      Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
      Dim oPnFCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermLong, daParamForPnF)
      Dim aVolume()() As Single
      Dim aPnFColumns() As CPNFColumn
      Dim abPnFBox() As CPNFBox
      Dim havNumBoxes As Integer
      Dim havNumColumns As Integer

      oPnFCalc.PointAndFigureData(aPnFColumns, havNumColumns, abPnFBox, havNumBoxes, aVolume)
      If havNumColumns = 0 And havNumBoxes = 0 Then Return Nothing

      If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing

      Dim atDirection() As enuDirection
      Dim anColumnNum() As Integer
      Dim anUnitNum() As Integer
      '*** Retrieves information on each PnF Box related to which point on the original DP it belongs to. ***
      PnFToBar(atDirection, anColumnNum, anUnitNum, aPnFColumns, abPnFBox, 0, oDP.NumRec - 1)

      Dim afOpen() As Single
      Dim afClose() As Single
      Dim afHigh() As Single
      Dim afLow() As Single
      Dim fBodyTopCurrent As Single
      Dim fBodyTopPrior As Single
      Dim fBodyTopPrior2 As Single
      Dim fBodyLengthCurrent As Single
      Dim fBodyLengthPrior As Single
      Dim fBodyLengthPrior2 As Single
      Dim fLongGapsCurrent As Single
      Dim fLongGapsPrior As Single
      Dim fLongGapsPrior2 As Single
      Dim fShortGapsCurrent As Single
      Dim fShortGapsPrior As Single
      Dim atPatternData() As CPatternBase.TypePatternData
      Dim atPatternResult() As CPatternBase.TypePatternResult
      Dim nNumDescriptions As Integer

      ' With five or fewer records the loop does not run, and Nothing is returned.
      For nRec As Integer = 5 To oDP.NumRec - 1

        If oOTDP.ArrTBO(nRec) - oOTDP.ArrTBO(nRec - 5) <= 5 Then

          'Retrieves all candles in the selected data server object.
          afOpen = oDP.ArrOpen
          afClose = oDP.ArrClose
          afHigh = oDP.ArrHigh
          afLow = oDP.ArrLow
          'Retrieves measurements for a candle.
          CandleMeasurements(afOpen, afClose, afHigh, afLow, fBodyTopCurrent, fBodyLengthPrior, fLongGapsPrior2, fBodyTopPrior, _
                            fBodyLengthPrior2, fBodyLengthCurrent, fLongGapsCurrent, fShortGapsCurrent, fBodyTopPrior2, _
                            fLongGapsPrior, fShortGapsPrior, nRec)
          ThreeBarBullishPatterns(nRec, oDP, atDirection, fBodyTopCurrent, fBodyTopPrior2, fBodyLengthCurrent, _
                                  fBodyLengthPrior, fLongGapsCurrent, fLongGapsPrior2, fShortGapsCurrent, msName, _
                                  NumMeasurements, modPatternUtils.enuCandleType.ThreeInsideUp, atPatternData, atPatternResult, nNumDescriptions, False)
          ThreeBarBearishPatterns(nRec, oDP, atDirection, fBodyTopCurrent, fBodyTopPrior2, fBodyLengthCurrent, _
                                    fBodyLengthPrior, fLongGapsCurrent, fLongGapsPrior2, fShortGapsCurrent, msName, _
                                    NumMeasurements, modPatternUtils.enuCandleType.ThreeInsideDown, atPatternData, atPatternResult, nNumDescriptions, False)
        End If

      Next

      ' Returns the pattern data list, not the result list that FindPatterns returns.
      ' PlotAllPatterns reads its direction and start and end records from this list.
      Return atPatternData

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

  ''' <summary>
  ''' Plots all the patterns from the specified oDP, can use an available oIndicatorLib
  ''' or calculate new indicators added to the library if required.
  ''' </summary>
  ''' <param name="oDP">The data to find and plot the patterns for.</param>
  ''' <param name="oIndicatorLib">Any available indicator, can also be used to add more
  ''' if needed.</param>
  ''' <param name="oPlot">The drawing canvas.</param>
  Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, _
                                       ByVal oIndicatorLib As CIndicatorLibBase, _
                                       ByVal oPlot As CSystemPlotBase)
    Dim sSourceData As String

    Dim trPatterns() As TypePatternData
    Dim nHighPrice As Single
    Dim nLowPrice As Single
    Dim nTrend As Integer
    Dim nHighRecord As Integer
    Dim nLowRecord As Integer

    Try
      sSourceData = String.Empty

      If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return

      ' Every plot call runs the full scan again. Nothing is cached between calls.
      trPatterns = FindAllPatterns(oDP, oIndicatorLib)

      ' An empty or missing list means no rectangles are drawn.
      If trPatterns Is Nothing OrElse trPatterns.Length = 0 Then
        Return
      End If

      For nPattern As Integer = 0 To trPatterns.Length - 1
        With trPatterns(nPattern)
          ' IIf returns an Object, and it is converted here to 1 for Buy and 0 for every other
          ' direction. That number is the index into manLineColor.
          nTrend = IIf(.nDirection = enuSignalSign.enuLong, 1, 0)
          ' The rectangle's top and bottom are the prices GetExtremes returns for the pattern's
          ' start through end records. The low and high record numbers are not used.
          GetExtremes(oDP, .nStartRec, .nEndRec, nLowPrice, nHighPrice, nLowRecord, nHighRecord)
          ' Colour, line style and width are all picked by the direction.
          oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, nHighPrice, nLowPrice, manLineColor(nTrend), manLineStyle(nTrend), manLineWidth(nTrend))
        End With
      Next

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Sub

  ''' <summary>
  ''' Plots a specific pattern from the specified tResult.
  ''' </summary>
  ''' <param name="oDP">The data to plot the pattern for from the specified tResult.</param>
  ''' <param name="oIndicatorLib">Any available indicator, can also be used to add more
  ''' if needed.</param>
  ''' <param name="oPlot">The drawing canvas.</param>
  ''' <param name="tResult">The specific pattern from the FindPatterns method.</param>
  Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, _
                                           ByVal oIndicatorLib As CIndicatorLibBase, _
                                           ByVal oPlot As CSystemPlotBase, _
                                           ByVal tResult As TypePatternResult, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nEndRec As Integer)
    Dim sSourceData As String

    Dim nTrend As Integer
    Dim nHighPrice As Single
    Dim nLowPrice As Single
    Dim nHighRecord As Integer
    Dim nLowRecord As Integer

    Try
      sSourceData = String.Empty

      If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return

      nTrend = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)
      GetExtremes(oDP, nStartRec, nEndRec, nLowPrice, nHighPrice, nLowRecord, nHighRecord)
      ' The range comes from the nStartRec and nEndRec arguments, not from tResult. Colour, style
      ' and width are all picked by nTrend.
      oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, nHighPrice, nLowPrice, manLineColor(nTrend), manLineStyle(nTrend), manLineWidth(nTrend))

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Sub

  ''' <summary>
  ''' Return True if the parameter at the selected index is allowed to be easily changeable
  ''' by the application, for example the parameters that are shown in a parameter window.
  ''' </summary>
  Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
    Get
      Dim sSourceData As String
      Try
        sSourceData = String.Empty

        ' No parameter is editable, whatever the index.
        ParameterEditable = False

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Calculates any custom measurements required for this system, and returns them
  ''' as an array of Single values. This pattern has no custom measurements and
  ''' returns Nothing.
  ''' </summary>
  ''' <param name="nStartRec">The start of the range on which to calculate the
  ''' custom measurements.</param>
  ''' <param name="nEndRec">The end of the range on which to calculate the
  ''' custom measurements.</param>
  ''' <param name="oDP">The Data Provider for which the custom measurements are to
  ''' be calculated.</param>
  ''' <param name="oSignals">The collection of signals representing the Trades for
  ''' which the custom measurements are calculated.</param>
  ''' <param name="oIndicators">The Indicator Library object containing any indicators
  ''' that are required to calculate the custom measurements.</param>
  ''' <param name="nIndex">The global system index of the system being optimized.</param>
  ''' <returns>Nothing, as there are no custom measurements.</returns>
  Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, _
                                                        ByVal nEndRec As Integer, _
                                                        ByVal oDP As CNSDPBase, _
                                                        ByVal oSignals As CSignalsBase, _
                                                        ByVal oIndicators As CIndicatorLibBase, _
                                                        ByVal nIndex As Integer) As Single()
    Dim sSourceData As String
    Try
      sSourceData = String.Empty

      'There are no custom measurements for this pattern.
      CalculateSystemMeasurements = Nothing

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceData)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSourceData, False)
    End Try
  End Function

End Class
