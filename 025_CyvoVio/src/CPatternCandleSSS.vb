Option Strict On
Option Explicit On

Imports ZenveLor
Imports ZenveLor.CPatternBase

Imports ZenveLor.CCalculationsBase
Imports ZenveLor.enuCalcParam
Imports ZenveLor.enuTerm
Imports ZenveLor.CSignalsBase


''' <summary>
''' Pattern plug-in built on CPatternBase. FindPatterns and FindAllPatterns run the same per-bar
''' scan; the first returns results for a range and the second returns pattern data for every
''' record. PlotAllPatterns draws from the FindAllPatterns output.
''' </summary>
Public Class CPatternCandleSSS
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Stick Sandwich", "SSS", "Stick sandwich (bullish) and side-by-side white lines (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub


    '=====================================================

#Region " ******************** Variables ******************** "


#End Region

    '' <Description>Three Stars in the South - A bullish candlestick price pattern.</Description>


#Region " ****************** Required Overrides ***************** "

    ''' <summary>
    ''' Both of the first two parameter values must be strictly above zero, so zero or a negative
    ''' value fails. On failure the caller gets the message in sErrorDescription; on success it is
    ''' left untouched.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE As String = "ValidParameters()"
        Dim sENHANCED_STACKTRACE As String = String.Empty

Try

    ' And evaluates both sides, so both parameter slots are always read.
    If (mafParamValue(0) > 0 And mafParamValue(1) > 0) Then
        ValidParameters = True
    Else
        sErrorDescription = "Not all parameters are set!"
        ValidParameters = False
    End If
    Exit Function

Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
    ' Reached only when FilterNativeException returns True. The filter runs before the stack
    ' unwinds, which is why the exception pointers are read there; any exception it rejects passes
    ' up to the caller. After logging, the function falls through and returns False.
    LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
End Try
    End Function

    '*******************************************************************************
    ' Function:     Description
    ' 
    ' Parameters:   None
    '
    ' Returns:      Pattern Description
    '
    ' Notes:        
    '   *****     Does not need to be changed     *****
    '*******************************************************************************
    Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Const sPROCEDURE As String = "Descrition()"
            Dim sENHANCED_STACKTRACE As String = String.Empty
            
    Try
        Return GetDescription(sKey)
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
        LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
    End Try

            ' Reached only after a logged exception, so callers get Nothing instead of a
            ' description.
            Return Nothing
        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Const sPROCEDURE As String = "Description()"
        Dim sENHANCED_STACKTRACE As String = String.Empty
        
Try
    ' Returns the same fixed text whatever sCode holds.
    Return "Dummy Description"
Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
    LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Const sPROCEDURE As String = "GetAllPatternCodes()"
        Dim sENHANCED_STACKTRACE As String = String.Empty
    
    Try
        ' This pattern exposes a single code, "All".
        GetAllPatternCodes = New String() {"All"}
        Exit Function
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
        LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
    End Try
    End Function

    ''' <summary>
    ''' The key is passed back unchanged as the pattern code.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Const sPROCEDURE As String = "GetPatternCodeFromKey()"
        Dim sENHANCED_STACKTRACE As String = String.Empty

    Try
        GetPatternCodeFromKey = sKey
        Exit Function
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
        LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
    End Try
    End Function

    '*******************************************************************************
    ' Function:     FindPatterns
    ' 
    ' Parameters:   oDP: Thread data
    '               atPrevResults: previous results in case outside patterns are required
    '               nStartRec: First record to run the test for
    '               nEndRec:   Last record to run the test for
    '
    ' Returns:      Pattern results
    '
    ' Notes:        
    '   1.  This method MUST be complete as it is called by the interface and optimizers.
    '   2.  This is a generic method that determines the available directions and 
    '       calls a specialized method for each direction - bullish or bearish.
    '   3.  If Outside patterns are required, the atPrevResults structure is populated with
    '       all patterns that were previously found by the caller (usually the optimizer).
    '*******************************************************************************

    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
                                              ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
                                              ByVal atPrevResults() As TypePatternResult, _
                                              ByVal nStartRec As Integer, _
                                              ByVal nEndRec As Integer) As TypePatternResult()


        Const sPROCEDURE As String = "FindPatterns()"
        Dim sENHANCED_STACKTRACE As String = String.Empty
        
        Dim i As Integer
        Dim oCalcPNFBox As CCalculationsBase
        Dim oCalcParams() As Single
        Dim oDPLocal As COTDPBase
        Dim aCurrBoxes()() As Single
        Dim aBarInSeries() As Integer, anDirection() As enuDirection, anBoxIndex() As Integer
        Dim atCurrBoxes() As CPNFBox, atCurrColumns() As CPNFColumn
        Dim atPatternData() As TypePatternData, atPatternResult() As TypePatternResult
        Dim fBarHP1 As Single, fBarLP1 As Single
        Dim fBarCP1 As Single, fBarOP1 As Single
        Dim fBarHeight1 As Single, fBarBody1 As Single
        Dim fBarUpShadow1 As Single, fBarDownShadow1 As Single
        Dim fBarHP2 As Single
        Dim fBarCP2 As Single, fBarOP2 As Single
        Dim nNumBoxes As Integer, nNumColumns As Integer, nNumPatterns As Integer
        

    Try

        ' Four-slot parameter block for the point-and-figure calculation. Slot 2 is rounded to a
        ' whole number by CInt, which rounds halves to even: 2.6 becomes 3 and 2.5 becomes 2. The
        ' result is then stored back as Single.
        ReDim oCalcParams(3)
        oCalcParams(0) = 2.0
        oCalcParams(1) = mafParamValue(0)
        oCalcParams(2) = CInt(mafParamValue(1))
        oCalcParams(3) = mnNumBarsToRun         ' CalculateAllAvailable bars

        oDPLocal = CType(oDP, COTDPBase)
        With oDPLocal
            oCalcPNFBox = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, _
                                           enuTerm.enuTermShort, oCalcParams)
        End With

        ' Fills the column and box arrays and their counts by reference. Everything below depends
        ' on these outputs.
        oCalcPNFBox.PointAndFigureData(atCurrColumns, nNumColumns, atCurrBoxes, nNumBoxes, aCurrBoxes)

        ' Gives up only when both counts are zero; a result with columns but no boxes, or the
        ' reverse, still goes on.
        If nNumColumns = 0 And nNumBoxes = 0 Then
            FindPatterns = Nothing
            Exit Function
        End If

        If oDP Is Nothing OrElse oDP.NumRec = 0 Then
            FindPatterns = Nothing
            Exit Function
        End If

        ' Convert PnF data to bars
        PnFToBar(anDirection, aBarInSeries, anBoxIndex, atCurrColumns, atCurrBoxes, _
        0, nEndRec)


        ' Starts no earlier than record 5 because the check below reads ArrTBO(i - 5). For
        ' example, a nStartRec of 2 begins the scan at 5.
        For i = Math.Max(nStartRec, 5) To nEndRec


            ' Skips a bar when ArrTBO rises by more than 5 across the last five records. For
            ' example, 20 against 14 gives 6, so the bar is skipped; 19 against 14 gives 5, so it
            ' is kept.
            If (oDPLocal.ArrTBO(i) - oDPLocal.ArrTBO(i - 5) > 5) Then
                Continue For
            End If

            ' Calculate all patterns with current bar as the last bar
            CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, _
                               fBarHP1, fBarOP1, fBarCP1, fBarLP1, _
                               fBarHeight1, fBarBody1, fBarUpShadow1, fBarDownShadow1, _
                               fBarHP2, fBarOP2, fBarCP2, i)

            '       1 2   
            '       |     Black tall real body
            '       3 |   
            '         4   Small black real body
            '           5 Small black real body
            ''   The first day is a long black day. That is followed by two small real bodies again black in color.
            ''   The body of candle 2 usually overlaps candle 1, but the candlestick rDaily range should not extend above the real body of the first day.
            ''   The third candlestick, also a small real body, forms a lower low and has a higher close than the
            ''   second candlestick rDaily range. Not all of the candles must open within the rDaily range of
            ''   the previous day's candlesticks. It is fine if either one of the candlesticks opens above the close
            ''   of the previous one. 
            ''   Validation: This pattern fail if candle 1 is not of large size relative to previous candles (3)



            ThreeBarBearishPatterns(i, oDP, anDirection, fBarHP1, fBarHP2, fBarBody1, _
                     fBarOP1, fBarUpShadow1, fBarCP1, fBarDownShadow1, msName, NumMeasurements, _
                     enuCandleType.SideBySideWhiteLines, atPatternData, atPatternResult, nNumPatterns, False)

            ' Both pattern calls append to the same atPatternData, atPatternResult and
            ' nNumPatterns. Matches therefore collect in bar order, and within one bar the
            ' three-bar result comes before the five-bar one. Both calls rely on
            ' CandleMeasurements having just filled the measurements for bar i.
            FiveBarBullishPatterns(i, oDP, anDirection, fBarHP1, fBarOP1, fBarCP1, _
                    fBarLP1, fBarHeight1, msName, NumMeasurements, enuCandleType.StickSandwich, _
                    atPatternData, atPatternResult, nNumPatterns, False)


        Next i


        ' The result array goes back as built by the pattern calls over the whole scan.
        FindPatterns = atPatternResult

        Exit Function

Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
    LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
End Try
    End Function

    '*******************************************************************************
    ' Function:     FindAllPatterns
    ' 
    ' Parameters:   oDP: Thread data
    '
    ' Returns:      Pattern data
    '
    ' Notes:        
    '   1.  This method MUST be complete as it is called by the interface and optimizers.
    '   2.  This is a generic method that determines the available directions and 
    '       calls a specialized method for each direction - bullish or bearish.
    '*******************************************************************************
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, _
                                              ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As TypePatternData()


        Const sPROCEDURE As String = "FindAllPatterns()"
        Dim sENHANCED_STACKTRACE As String = String.Empty
        
        Dim i As Integer
        Dim oCalcPNFBox As CCalculationsBase
        Dim oCalcParams() As Single
        Dim oDPLocal As COTDPBase
        Dim aCurrBoxes()() As Single
        Dim aBarInSeries() As Integer, anDirection() As enuDirection, anBoxIndex() As Integer
        Dim atCurrBoxes() As CPNFBox, atCurrColumns() As CPNFColumn
        Dim atPatternData() As TypePatternData, atPatternResult() As TypePatternResult
        Dim fBarHP1 As Single, fBarLP1 As Single
        Dim fBarCP1 As Single, fBarOP1 As Single
        Dim fBarHeight1 As Single, fBarBody1 As Single
        Dim fBarUpShadow1 As Single, fBarDownShadow1 As Single
        Dim fBarHP2 As Single
        Dim fBarCP2 As Single, fBarOP2 As Single
        Dim nNumBoxes As Integer, nNumColumns As Integer, nNumPatterns As Integer
        

    Try

        ReDim oCalcParams(3)
        oCalcParams(0) = 2.0
        oCalcParams(1) = mafParamValue(0)
        oCalcParams(2) = CInt(mafParamValue(1))
        oCalcParams(3) = mnNumBarsToRun         ' CalculateAllAvailable bars

        oDPLocal = CType(oDP, COTDPBase)
        With oDPLocal
            oCalcPNFBox = .GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, _
                                           enuTerm.enuTermShort, oCalcParams)
        End With

        oCalcPNFBox.PointAndFigureData(atCurrColumns, nNumColumns, atCurrBoxes, nNumBoxes, aCurrBoxes)

        If nNumColumns = 0 And nNumBoxes = 0 Then
            FindAllPatterns = Nothing
            Exit Function
        End If

        If oDP Is Nothing OrElse oDP.NumRec = 0 Then
            FindAllPatterns = Nothing
            Exit Function
        End If

        ' Convert PnF data to bars
        PnFToBar(anDirection, aBarInSeries, anBoxIndex, atCurrColumns, atCurrBoxes, _
        0, oDP.NumRec - 1)


        ' Covers every record from 5 to the last one. With six or fewer records there is at most
        ' one pass, and with five or fewer there are none.
        For i = 5 To oDP.NumRec - 1


            If (oDPLocal.ArrTBO(i) - oDPLocal.ArrTBO(i - 5) > 5) Then
                Continue For
            End If

            ' Calculate all patterns with current bar as the last bar
            CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, _
                               fBarHP1, fBarOP1, fBarCP1, fBarLP1, _
                               fBarHeight1, fBarBody1, fBarUpShadow1, fBarDownShadow1, _
                               fBarHP2, fBarOP2, fBarCP2, i)

            '       1 2   
            '       |     Black tall real body
            '       3 |   
            '         4   Small black real body
            '           5 Small black real body
            ''   The first day is a long black day. That is followed by two small real bodies again black in color.
            ''   The body of candle 2 usually overlaps candle 1, but the candlestick rDaily range should not extend above the real body of the first day.
            ''   The third candlestick, also a small real body, forms a lower low and has a higher close than the
            ''   second candlestick rDaily range. Not all of the candles must open within the rDaily range of
            ''   the previous day's candlesticks. It is fine if either one of the candlesticks opens above the close
            ''   of the previous one. 
            ''   Validation: This pattern fail if candle 1 is not of large size relative to previous candles (3)



            ThreeBarBearishPatterns(i, oDP, anDirection, fBarHP1, fBarHP2, fBarBody1, _
                     fBarOP1, fBarUpShadow1, fBarCP1, fBarDownShadow1, msName, NumMeasurements, _
                     enuCandleType.SideBySideWhiteLines, atPatternData, atPatternResult, nNumPatterns, False)

            FiveBarBullishPatterns(i, oDP, anDirection, fBarHP1, fBarOP1, fBarCP1, _
                    fBarLP1, fBarHeight1, msName, NumMeasurements, enuCandleType.StickSandwich, _
                    atPatternData, atPatternResult, nNumPatterns, False)


        Next i


        FindAllPatterns = atPatternData

        Exit Function

Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
    LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
End Try
    End Function

    '*******************************************************************************
    ' Function:     PlotAllPatterns
    ' 
    ' Parameters:   oDP: Thread data
    '
    ' Returns:      
    '
    ' Notes:        
    '   1.  This method MUST be complete as it is called by the interface and optimizers.
    '   2.  This is a generic method that determines the available directions and 
    '       calls a specialized method for each direction - bullish or bearish.
    '*******************************************************************************
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, _
                                         ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
                                         ByVal oPlot As CSystemPlotBase)


        Const sPROCEDURE As String = "PlotAllPatterns()"
        Dim sENHANCED_STACKTRACE As String = String.Empty
        
        Dim nPatterns() As TypePatternData
        Dim fHigh As Single, fLow As Single
        Dim nDirection As Integer, nExtremeHigh As Integer, nExtremeLow As Integer
        Dim i As Integer
        

    Try

        If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

        ' Plotting reruns the full scan over all records instead of reusing earlier results.
        nPatterns = FindAllPatterns(oDP, oIndicatorLib)
        If nPatterns Is Nothing OrElse nPatterns.Length = 0 Then Exit Sub

        For i = 0 To nPatterns.Length - 1
            With nPatterns(i)
                ' Positive signals map to index 1 and every other sign maps to 0. Colour, style
                ' and width all follow direction.
                nDirection = CInt(IIf(.nDirection = enuSignalSign.enuLong, 1, 0))
                ' Fills fLow and fHigh with the price extremes over the pattern's records, so the
                ' rectangle encloses the whole formation.
                GetExtremes(oDP, .nStartRec, .nEndRec, fLow, fHigh, nExtremeLow, nExtremeHigh)
                oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, fHigh, fLow, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
            End With

        Next i

        Exit Sub

Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
    LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
End Try
    End Sub

    '*******************************************************************************
    ' Function:     PlotSpecifiedParameters
    ' 
    ' Parameters:   iPlot: main chart plot
    '               oIndicator[]: indicator charts
    '               tBox: Specific Pn&G Box to be plotted
    '               iStartRec, iEndRec
    '
    ' Returns:      
    '
    ' Notes:        
    '   1.  This method MUST be complete as it is called by the interface and optimizers.
    '   2.  This is a generic method that determines the available directions and 
    '       calls a specialized method for each direction - bullish or bearish.
    '*******************************************************************************
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, _
                                             ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
                                             ByVal oPlot As CSystemPlotBase, _
                                             ByVal tResult As TypePatternResult, _
                                             ByVal nStartRec As Integer, ByVal nEndRec As Integer)


        Const sPROCEDURE As String = "PlotSpecifiedParameters()"
        Dim sENHANCED_STACKTRACE As String = String.Empty
        
        Dim fHigh As Single, fLow As Single
        Dim nDirection As Integer, nExtremeHigh As Integer, nExtremeLow As Integer
        
    Try

        If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

        ' IIf evaluates both branches and returns Object, hence the CInt. manLineColor,
        ' manLineStyle and manLineWidth each need an entry at index 1.
        nDirection = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0))

        GetExtremes(oDP, nStartRec, nEndRec, fLow, fHigh, nExtremeLow, nExtremeHigh)
        ' Unlike PlotAllPatterns, style and width follow direction here as well as colour.
        oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fHigh, fLow, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))

        Exit Sub

Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
    LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
End Try

    End Sub


#End Region

#Region " ****************** Unique Methods ***************** "

    ' Place all non-interface code here
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Const sPROCEDURE As String = "ParameterEditable.Get()"
            Dim sENHANCED_STACKTRACE As String = String.Empty

    Try
        ' Every parameter index reports as not editable.
        ParameterEditable = False
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
        LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
    End Try
        End Get
    End Property

    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, _
                                                          ByVal nEndRec As Integer, _
                                                          ByVal oDP As CNSDPBase, _
                                                          ByVal oSignals As CSignalsBase, _
                                                          ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                          ByVal nIndex As Integer) As Single()
        Const sPROCEDURE As String = "CalcSystemMeas"
        Dim sENHANCED_STACKTRACE As String = String.Empty
        
    Try
        ' This pattern supplies no system measurements for any range or index.
        Return Nothing
    Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sENHANCED_STACKTRACE)
        LogError(exc, Err.Number, Err.Description, String.Concat(exc.StackTrace, ControlChars.NewLine, ControlChars.NewLine, "NATIVE EXCEPTION INFO/STACK:", ControlChars.NewLine, sENHANCED_STACKTRACE), False)
    End Try
    End Function


#End Region


End Class
