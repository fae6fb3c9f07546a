' Finds three-bar candle runs, tagging bullish ones as ThreeWhiteSoldiers and bearish ones as
' ThreeBlackCrows, and draws a rectangle around each match. FindPatterns and FindAllPatterns both
' build a point-and-figure calculation from the box size and reversal parameters. They turn its
' columns and boxes into a per-bar direction array with PnFToBar, then walk the bars, measuring
' each eligible candle and passing the measurements and directions to the shared bullish and
' bearish three-bar tests. PlotAllPatterns runs FindAllPatterns and picks the Bullish or Bearish
' display settings from each result's direction; PlotSpecificPattern does the same for one given
' result. Every member wraps its body in a filtered Catch that logs the exception, after which the
' member returns whatever had been assigned so far, usually the type's default.
Option Strict Off
Option Explicit On

Imports ZenveLor
Public Class CPatternCandleTSC : Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Three Soldiers and Crows", "TSC", "Three white soldiers (bullish) and three black crows (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Slot 0 is Bearish and slot 1 is Bullish; the plotting code selects slot 1 for long
        ' results and slot 0 for all others.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Parameter 0 is the box size (float, default 1) and parameter 1 is the reversal (integer,
        ' default 3); the rest of the class reads them as mafParamValue(0) and mafParamValue(1).
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            ' Both values must be strictly above zero, for example box 0.5 with reversal 3 passes,
            ' while reversal 0 falls through to the error text; And evaluates both comparisons
            ' every time.
            If (mafParamValue(0) > 0 And mafParamValue(1) > 0) Then
                ValidParameters = True
                Exit Function
            End If
            sErrorDescription = "Not all parameters are set!"
            ValidParameters = False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function

    ''' <summary>
    ''' As the Default property, it lets callers write pattern(sKey); the text comes straight from
    ''' GetDescription with no local processing.
    ''' </summary>
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNATIVE_EXCEPTION As String = String.Empty

            Try
                PatternDescription = GetDescription(sKey)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
            End Try

        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            ' The same fixed text is returned whatever sCode holds.
            PatternDescriptionFromCode = "Dummy Description"
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            ' One-element array (upper bound 0), so callers see a single code covering both
            ' directions.
            Dim sRet(0) As String

            sRet(0) = "All"

            GetAllPatternCodes = sRet
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            ' Keys and codes are treated as identical, so the key is returned unchanged.
            GetPatternCodeFromKey = sKey
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function

    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As CPatternBase.TypePatternResult()
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            Dim k As Integer, nNumPnFBoxes As Integer, nNumPnFColumns As Integer
            ' These four values configure the point-and-figure calculation; CInt rounds the
            ' reversal to an integer using banker's rounding, so 3.6 becomes 4 and 2.5 becomes 2.
            Dim afFilterParams() As Single = {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}
            ' With Option Strict Off this narrowing assignment compiles, but at run time oDP must
            ' actually be a COTDPBase or the cast throws.
            Dim oOTDP As COTDPBase = oDP
            Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermLong, afFilterParams)
            Dim oPNFColumns() As CPNFColumn, oPNFBoxes() As CPNFBox, aafPnFValues()() As Single
            Dim aeDirections() As enuDirection, anPnFColumns() As Integer, anPnFBars() As Integer
            Dim adtPatternData() As CPatternBase.TypePatternData, atPatternData() As CPatternBase.TypePatternResult

            ' Supplies the columns, boxes and their counts that the empty check and PnFToBar below
            ' rely on.
            oCalc.PointAndFigureData(oPNFColumns, nNumPnFColumns, oPNFBoxes, nNumPnFBoxes, aafPnFValues)
            ' Exits early only when both counts are zero; a result with boxes but no columns, or
            ' the reverse, still continues.
            If nNumPnFColumns = 0 And nNumPnFBoxes = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            ' Directions are mapped from record 0 up to nEndRec, not from nStartRec, so
            ' aeDirections covers every bar the loop can index, including those before nStartRec.
            PnFToBar(aeDirections, anPnFColumns, anPnFBars, oPNFColumns, oPNFBoxes, 0, nEndRec)

            Dim nCandleCount As Integer
            Dim afFCOpen() As Single, afFCClose() As Single, afFCHigh() As Single, afFCLow() As Single
            Dim fIsWhiteCandle As Single, fO_Lo_Br As Single, fIsWhiteEndCandle As Single, fHe_Br As Single, fTop_He_Open As Single, fC_O_Br As Single
            Dim fIsWhiteMiddleCandle As Single, fUC_Lo_Open As Single, fC_Lo_Body As Single, fUC_Lo_Body As Single, fLc_Lo_Close As Single

            ' The lower bound of 5 keeps nCandleCount - 5 at index 0 or above; for example,
            ' nStartRec 2 starts the loop at 5, while nStartRec 40 starts it at 40.
            For nCandleCount = Math.Max(nStartRec, 5) To nEndRec
                ' A bar is tested only when ArrTBO has risen by at most 5 across the last five
                ' records; for example, 120 against 116 (difference 4) passes, while 120 against
                ' 113 (difference 7) skips the bar.
                If (oOTDP.ArrTBO(nCandleCount) - oOTDP.ArrTBO(nCandleCount - 5)) <= 5 Then
                    'Get Arrays of Open, Close, High, Low Values of FC Chart
                    afFCOpen = oDP.ArrOpen
                    afFCClose = oDP.ArrClose
                    afFCHigh = oDP.ArrHigh
                    afFCLow = oDP.ArrLow

                    'Get Candle Measurements
                    CandleMeasurements(afFCOpen, afFCClose, afFCHigh, afFCLow, fIsWhiteCandle, fO_Lo_Br, fIsWhiteEndCandle, fHe_Br, fTop_He_Open, fC_O_Br, fIsWhiteMiddleCandle, _
                    fUC_Lo_Open, fC_Lo_Body, fUC_Lo_Body, fLc_Lo_Close, nCandleCount)

                    ' Both tests receive the same k, adtPatternData and atPatternData, so bullish
                    ' and bearish matches for this bar go into the same collections.
                    ThreeBarBullishPatterns(nCandleCount, oDP, aeDirections, fIsWhiteCandle, fC_Lo_Body, fC_O_Br, fO_Lo_Br, fIsWhiteMiddleCandle, _
                    fIsWhiteEndCandle, fUC_Lo_Open, msName, NumMeasurements, enuCandleType.ThreeWhiteSoldiers, adtPatternData, atPatternData, k, False)

                    ThreeBarBearishPatterns(nCandleCount, oDP, aeDirections, fIsWhiteCandle, fC_Lo_Body, fC_O_Br, fO_Lo_Br, fIsWhiteMiddleCandle, _
                    fIsWhiteEndCandle, fUC_Lo_Open, msName, NumMeasurements, enuCandleType.ThreeBlackCrows, adtPatternData, atPatternData, k, False)
                End If
            Next nCandleCount

            ' Returns the result array atPatternData, while FindAllPatterns returns the
            ' pattern-data array adtPatternData.
            FindPatterns = atPatternData
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function
    ''' <summary>
    ''' Same pipeline as FindPatterns, but over every record, and it returns TypePatternData, which
    ''' PlotAllPatterns consumes.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As CPatternBase.TypePatternData()
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            Dim k As Integer, nNumPnFBoxes As Integer, nNumPnFColumns As Integer
            Dim afFilterParams() As Single = {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}
            Dim oOTDP As COTDPBase = oDP
            Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermLong, afFilterParams)
            Dim oPNFColumns() As CPNFColumn, oPNFBoxes() As CPNFBox, aafPnFValues()() As Single
            Dim aeDirections() As enuDirection, anPnFColumns() As Integer, anPnFBars() As Integer
            Dim adtPatternData() As CPatternBase.TypePatternData, atPatternData() As CPatternBase.TypePatternResult

            oCalc.PointAndFigureData(oPNFColumns, nNumPnFColumns, oPNFBoxes, nNumPnFBoxes, aafPnFValues)
            If nNumPnFColumns = 0 And nNumPnFBoxes = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If


            ' The direction mapping spans the whole series, from record 0 to NumRec - 1.
            PnFToBar(aeDirections, anPnFColumns, anPnFBars, oPNFColumns, oPNFBoxes, 0, oDP.NumRec - 1)

            Dim nCandleCount As Integer
            Dim afFCOpen() As Single, afFCClose() As Single, afFCHigh() As Single, afFCLow() As Single
            Dim fIsWhiteCandle As Single, fO_Lo_Br As Single, fIsWhiteEndCandle As Single, fHe_Br As Single, fTop_He_Open As Single, fC_O_Br As Single
            Dim fIsWhiteMiddleCandle As Single, fUC_Lo_Open As Single, fC_Lo_Body As Single, fUC_Lo_Body As Single, fLc_Lo_Close As Single

            ' Starting at 5 keeps the five-bar lookback on ArrTBO inside the array; a series of
            ' five or fewer records never enters the loop and returns an unset array.
            For nCandleCount = 5 To oDP.NumRec - 1
                If (oOTDP.ArrTBO(nCandleCount) - oOTDP.ArrTBO(nCandleCount - 5)) <= 5 Then
                    'Get Arrays of Open, Close, High, Low Values of FC Chart
                    afFCOpen = oDP.ArrOpen
                    afFCClose = oDP.ArrClose
                    afFCHigh = oDP.ArrHigh
                    afFCLow = oDP.ArrLow

                    'Get Candle Measurements
                    CandleMeasurements(afFCOpen, afFCClose, afFCHigh, afFCLow, fIsWhiteCandle, fO_Lo_Br, fIsWhiteEndCandle, fHe_Br, fTop_He_Open, fC_O_Br, fIsWhiteMiddleCandle, _
                    fUC_Lo_Open, fC_Lo_Body, fUC_Lo_Body, fLc_Lo_Close, nCandleCount)

                    ThreeBarBullishPatterns(nCandleCount, oDP, aeDirections, fIsWhiteCandle, fC_Lo_Body, fC_O_Br, fO_Lo_Br, fIsWhiteMiddleCandle, _
                    fIsWhiteEndCandle, fUC_Lo_Open, msName, NumMeasurements, enuCandleType.ThreeWhiteSoldiers, adtPatternData, atPatternData, k, False)

                    ThreeBarBearishPatterns(nCandleCount, oDP, aeDirections, fIsWhiteCandle, fC_Lo_Body, fC_O_Br, fO_Lo_Br, fIsWhiteMiddleCandle, _
                    fIsWhiteEndCandle, fUC_Lo_Open, msName, NumMeasurements, enuCandleType.ThreeBlackCrows, adtPatternData, atPatternData, k, False)
                End If
            Next nCandleCount

            ' The return is adtPatternData, the array filled by the three-bar tests through the
            ' shared arguments.
            FindAllPatterns = adtPatternData
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function

    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Dim tFindAllPatterns() As TypePatternData, i As Integer, nDirection As Integer
        Dim nTmp1 As Integer, nTmp2 As Integer, sngMinY As Single, sngMaxY As Single

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            ' Detection is rerun on every call, so the drawing always reflects the current
            ' parameters and data.
            tFindAllPatterns = FindAllPatterns(oDP, oIndicatorLib)
            ' Nothing or an empty array means no matches, so nothing is drawn.
            If tFindAllPatterns Is Nothing OrElse tFindAllPatterns.Length = 0 Then Exit Sub

            For i = 0 To tFindAllPatterns.Length - 1
                ' Maps enuLong to 1 (Bullish slot) and any other sign to 0 (Bearish slot),
                ' matching the order given to InitializeDisplaySettings.
                nDirection = IIf(tFindAllPatterns(i).nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
                ' Returns the highest and lowest prices between the pattern's start and end
                ' records to size the rectangle; the two integer outputs are not used.
                GetExtremes(oDP, tFindAllPatterns(i).nStartRec, tFindAllPatterns(i).nEndRec, sngMaxY, sngMinY, nTmp1, nTmp2)
                ' Colour, style and width all follow direction, as in PlotSpecificPattern.
                oPlot.PlotPriceEngulfRect(tFindAllPatterns(i).nStartRec, tFindAllPatterns(i).nEndRec, sngMinY, sngMaxY, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
            Next i
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Sub

    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Dim nDirection As Integer, sngMinY As Single, sngMaxY As Single
        Dim nTmp1 As Integer, nTmp2 As Integer

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            ' Same direction-to-slot mapping as PlotAllPatterns, so a single pattern and the full
            ' set are drawn the same way.
            nDirection = IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
            ' The record span comes from the nStartRec and nEndRec parameters, not from tResult,
            ' so the caller decides which bars the rectangle covers.
            GetExtremes(oDP, nStartRec, nEndRec, sngMaxY, sngMinY, nTmp1, nTmp2)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, sngMinY, sngMaxY, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNATIVE_EXCEPTION As String = String.Empty

            Try
                ' No parameter can be edited, whatever nIndex is passed.
                ParameterEditable = False
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
            End Try

        End Get
    End Property

    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNATIVE_EXCEPTION As String = String.Empty

        Try
            ' Returns Nothing for any range and index, even though four measurement names are
            ' declared in the constructor.
            CalculateSystemMeasurements = Nothing
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNATIVE_EXCEPTION)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION, False)
        End Try

    End Function
End Class
