' Detects bullish and bearish tasuki candle patterns and draws a box around each one on the price
' chart. Both finders ask the data provider for a point-and-figure calculation built from the box
' size and reversal parameters. PnFToBar then maps its columns back onto bars to give a direction
' per bar. The finders then walk the bars, compute candle measurements for each qualifying bar,
' and hand them with those directions to the shared three-bar bullish and bearish detectors.
' FindPatterns scans a requested range and returns results, while FindAllPatterns scans every
' record and returns pattern data, which PlotAllPatterns reruns and plots. Every member except the
' constructor logs exceptions through the same filtered catch and then leaves, so functions return
' their default value.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Declares no fields of its own, so each call recomputes the point-and-figure data and candle
''' measurements from the data provider it is given.
''' </summary>
Public Class CPatternCandleTAS
    Inherits CPatternBase

    ''' <summary>
    ''' Display slots are ordered Bearish then Bullish, giving index 0 and 1, which the plot methods
    ''' use to pick colour, style and width. The two parameters default to a box size of 1 and a
    ''' reversal of 3 and are read below as mafParamValue(0) and mafParamValue(1).
    ''' </summary>
    Public Sub New()
        InitializeDescription("Tasuki", "TAS", "Bullish and bearish tasuki gaps. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

#Region "Exec Functions"
    '=========================================================================
    ' Checks parameters for consistency
    ' Return values:
    '     True     - parameters OK
    '     False    - parameters not OK
    '=========================================================================
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            Select Case True

                ' Select Case True takes the first case that evaluates to True, and And evaluates
                ' both comparisons, so both values must be strictly positive. For example, box
                ' size 0.5 with reversal 3 passes, while reversal 0 sets the message and returns
                ' False.
                Case mafParamValue(0) > 0 And mafParamValue(1) > 0
                    ValidParameters = True
                Case Else
                    sErrorDescription = "Not all parameters are set!"
                    ValidParameters = False
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#End Region

#Region "Pattern Information"
    '=========================================================================
    ' Returns pattern description by key
    '=========================================================================
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeError As String = String.Empty

            Try
                ' Being the Default property, it lets callers index the object directly with a
                ' key, and the lookup is delegated entirely to GetDescription.
                PatternDescription = GetDescription(sKey)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
    '=========================================================================
    ' Returns pattern description by code
    '=========================================================================
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeError As String = String.Empty

        Try
            PatternDescriptionFromCode = "Dummy Description"
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function
    '=========================================================================
    ' Function returns all pattern codes
    '=========================================================================
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeError As String = String.Empty
        Dim asRes() As String

        Try
            ' One code covers both directions, so callers cannot request the bullish or bearish
            ' variant separately by code.
            ReDim asRes(0)
            asRes(0) = "All"

            Return asRes
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function
    '=========================================================================
    ' Function returns pattern key depend on properties (used to distingush
    '               patterns on different types)
    '=========================================================================
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeError As String = String.Empty

        Try
            ' The key is returned unchanged, so key and code are the same string for this pattern.
            GetPatternCodeFromKey = sKey
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#End Region

#Region "Patterngroup Exec Functions"
    '=========================================================================
    ' Function returns found patterns in the given record range
    '=========================================================================
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
                                           ByVal oIndicatorLib As CIndicatorLibBase, _
                                           ByVal atPrevResults() As CPatternBase.TypePatternResult, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nEndRec As Integer) As CPatternBase.TypePatternResult()
        Dim aafPriceMatrix As Single()()
        Dim anBrickNumber() As Integer
        Dim aenDirection() As ZenveLor.enuDirection
        Dim anCrossInCol() As Integer
        Dim atBox() As CPNFBox
        Dim atColumn() As CPNFColumn
        ' atPattern, atResult and nPatternIndex start as Nothing and 0 and are passed to both
        ' detectors on every bar. The arrays returned at the end are whatever those detectors have
        ' left in them.
        Dim atPattern() As CPatternBase.TypePatternData
        Dim atResult() As CPatternBase.TypePatternResult
        Dim nNumBoxes, nNumColumns, i As Integer
        ' These measurement values are overwritten for each tested bar by CandleMeasurements and
        ' describe only bar i at the time the detectors run.
        Dim fOpenMinusClose, fCloseMinusOpen, fAbsBodySize As Single
        Dim fBodySizePos, fBodySizeNeg As Single
        Dim fOpenGapUpBody, fOpenGapDownBody As Single
        Dim fHiGapUpBody, fHiGapDownBody As Single
        Dim fLowGapUpBody, fLowGapDownBody As Single
        Dim nPatternIndex As Integer
        Dim oOTDP As COTDPBase
        Dim sNativeError As String = String.Empty

        Try
            '-----------------------------------------------------------------
            ' Find P&F Data
            '-----------------------------------------------------------------
            oOTDP = CType(oDP, COTDPBase)
            ' The calculation receives a fixed leading value, the box size, the reversal converted
            ' with CInt (3.0 gives 3, and 2.5 gives 2 under banker's rounding) and mnNumBarsToRun.
            ' PointAndFigureData then fills the columns, boxes, their counts and the price matrix
            ' through its arguments.
            oOTDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, ZenveLor.enuTerm.enuTermShort, New Single() {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}).PointAndFigureData(atColumn, nNumColumns, atBox, nNumBoxes, aafPriceMatrix)
            ' Exits only when both counts are zero; a chart with columns but no boxes, or the
            ' reverse, still goes on to be mapped.
            If nNumColumns = 0 And nNumBoxes = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            ' -----------------------------------------------------------
            ' We don't have any dates to match anything to
            ' -----------------------------------------------------------
            If _
                oDP Is Nothing OrElse _
                oDP.NumRec = 0 _
            Then
                ' An empty data provider gives Nothing, the same as an empty chart, so callers see
                ' no difference between the two cases.
                Return Nothing
            End If
            ' -----------------------------------------------------------
            ' Create the P&F chart
            ' -----------------------------------------------------------
            PnFToBar(aenDirection, anBrickNumber, anCrossInCol, atColumn, atBox, 0, nEndRec)

            ' -----------------------------------------------------------
            ' Find each bar that has a pattern
            ' -----------------------------------------------------------
            For i = Math.Max(nStartRec, 5) To nEndRec
                'IF PATTEREN IS WITHIN 5 DAYS
                If oOTDP.ArrTBO(i) - oOTDP.ArrTBO(i - 5) <= 5 Then
                    ' Reached for bars from Math.Max(nStartRec, 5) to nEndRec whose ArrTBO value
                    ' is at most 5 above the value five bars back. Starting at 5 keeps i - 5 at
                    ' zero or above, so nStartRec 2 starts at bar 5. ArrTBO 105 against 100
                    ' passes, while 107 against 100 is skipped. The chart was mapped from record
                    ' 0, so bars before nStartRec also have directions.
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, fBodySizePos, fBodySizeNeg, fAbsBodySize, fCloseMinusOpen, fOpenMinusClose, fOpenGapDownBody, fLowGapDownBody, fHiGapDownBody, fOpenGapUpBody, fLowGapUpBody, fHiGapUpBody, i)

                    ' Both detectors get identical measurement arguments and differ only in method
                    ' and candle type. Because they share atPattern, atResult and nPatternIndex,
                    ' the bullish call runs first for each bar, and a bar matching both yields the
                    ' bullish entry ahead of the bearish one.
                    ThreeBarBullishPatterns(i, oDP, aenDirection, fBodySizePos, fOpenGapUpBody, fOpenGapDownBody, fBodySizeNeg, fLowGapDownBody, fAbsBodySize, fHiGapDownBody, msName, NumMeasurements, enuCandleType.TasukiBull, atPattern, atResult, nPatternIndex, False)
                    ThreeBarBearishPatterns(i, oDP, aenDirection, fBodySizePos, fOpenGapUpBody, fOpenGapDownBody, fBodySizeNeg, fLowGapDownBody, fAbsBodySize, fHiGapDownBody, msName, NumMeasurements, enuCandleType.TasukiBear, atPattern, atResult, nPatternIndex, False)
                End If
            Next i

            ' Only the result array is returned, so with nEndRec below 5 the loop never runs and
            ' Nothing comes back.
            Return atResult
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function
    '=========================================================================
    ' Function returns all founded patterns
    '=========================================================================
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, _
                                              ByVal oIndicatorLib As CIndicatorLibBase) As CPatternBase.TypePatternData()
        Dim aafPriceMatrix As Single()()
        Dim anBrickNumber() As Integer
        Dim aenDirection() As ZenveLor.enuDirection
        Dim anCrossInCol() As Integer
        Dim atBox() As CPNFBox
        Dim atColumn() As CPNFColumn
        Dim atPattern() As CPatternBase.TypePatternData
        Dim atResult() As CPatternBase.TypePatternResult
        Dim nNumBoxes, nNumColumns, i As Integer
        Dim fOpenMinusClose, fCloseMinusOpen, fAbsBodySize As Single
        Dim fBodySizePos, fBodySizeNeg As Single
        Dim fOpenGapUpBody, fOpenGapDownBody As Single
        Dim fHiGapUpBody, fHiGapDownBody As Single
        Dim fLowGapUpBody, fLowGapDownBody As Single
        Dim nPatternIndex As Integer
        Dim oOTDP As COTDPBase
        Dim sNativeError As String = String.Empty

        Try
            '-----------------------------------------------------------------
            ' Find P&F Data
            '-----------------------------------------------------------------
            oOTDP = CType(oDP, COTDPBase)
            ' Uses the same point-and-figure request as FindPatterns, so both finders see the same
            ' chart for the same parameters.
            oOTDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, ZenveLor.enuTerm.enuTermShort, New Single() {2, mafParamValue(0), CInt(mafParamValue(1)), mnNumBarsToRun}).PointAndFigureData(atColumn, nNumColumns, atBox, nNumBoxes, aafPriceMatrix)
            ' As in FindPatterns, only a chart with no columns and no boxes stops the search.
            If nNumColumns = 0 And nNumBoxes = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            ' -----------------------------------------------------------
            ' We don't have any dates to match anything to
            ' -----------------------------------------------------------
            If _
                oDP Is Nothing OrElse _
                oDP.NumRec = 0 _
            Then
                ' With no records there are no bars to map, so Nothing is returned before PnFToBar
                ' is called.
                Return Nothing
            End If
            ' -----------------------------------------------------------
            ' Create the P&F chart
            ' -----------------------------------------------------------
            PnFToBar(aenDirection, anBrickNumber, anCrossInCol, atColumn, atBox, 0, oDP.NumRec - 1)

            ' -----------------------------------------------------------
            ' Find each bar that has a pattern
            ' -----------------------------------------------------------
            For i = 5 To oDP.NumRec - 1
                'IF PATTEREN IS WITHIN 5 DAYS
                If oOTDP.ArrTBO(i) - oOTDP.ArrTBO(i - 5) <= 5 Then
                    ' Applies the same ArrTBO test and measurements as FindPatterns but over every
                    ' record from 5 to NumRec - 1, ignoring any requested range. With five records
                    ' or fewer the loop body never runs and Nothing is returned.
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow, fBodySizePos, fBodySizeNeg, fAbsBodySize, fCloseMinusOpen, fOpenMinusClose, fOpenGapDownBody, fLowGapDownBody, fHiGapDownBody, fOpenGapUpBody, fLowGapUpBody, fHiGapUpBody, i)

                    ' Runs the same bullish-then-bearish order as FindPatterns, writing into the
                    ' same shared arrays and index.
                    ThreeBarBullishPatterns(i, oDP, aenDirection, fBodySizePos, fOpenGapUpBody, fOpenGapDownBody, fBodySizeNeg, fLowGapDownBody, fAbsBodySize, fHiGapDownBody, msName, NumMeasurements, enuCandleType.TasukiBull, atPattern, atResult, nPatternIndex, False)
                    ThreeBarBearishPatterns(i, oDP, aenDirection, fBodySizePos, fOpenGapUpBody, fOpenGapDownBody, fBodySizeNeg, fLowGapDownBody, fAbsBodySize, fHiGapDownBody, msName, NumMeasurements, enuCandleType.TasukiBear, atPattern, atResult, nPatternIndex, False)
                End If
            Next i

            ' Returns the pattern data array rather than the results, because PlotAllPatterns
            ' reads nStartRec, nEndRec and nDirection from each entry.
            Return atPattern
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function
    '=========================================================================
    ' Allow patterns to plot after FoundAllPatterns has been called
    '=========================================================================
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, _
                                         ByVal oIndicatorLib As CIndicatorLibBase, _
                                         ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = String.Empty
        Dim tPattern() As CPatternBase.TypePatternData
        Dim i, nDirection As Integer
        Dim fHigh, fLow As Single
        Dim nEndLowRec, nEndHighRec As Integer

        Try
            ' -----------------------------------------------------------
            ' We don't have any dates to match anything to
            ' -----------------------------------------------------------
            If _
                oDP Is Nothing OrElse _
                oDP.NumRec = 0 _
            Then
                ' Nothing is plotted without records, and FindAllPatterns is not run at all.
                Exit Sub
            End If

            ' -----------------------------------------------------------
            ' Get all patterns and check for something found
            ' -----------------------------------------------------------
            tPattern = FindAllPatterns(oDP, oIndicatorLib)

            ' FindAllPatterns returns Nothing on an empty chart, on no matches, or after a caught
            ' exception, and all of these end plotting here.
            If tPattern Is Nothing OrElse tPattern.Length = 0 Then
                Exit Sub
            End If

            ' -----------------------------------------------------------
            ' Plot the patterns from tPattern
            ' -----------------------------------------------------------
            For i = 0 To tPattern.Length - 1
                ' A long signal maps to index 1 (Bullish) and anything else to 0 (Bearish),
                ' following the display order set in the constructor. IIf evaluates both branches
                ' and returns Object, which Option Strict Off lets convert to Integer.
                nDirection = IIf(tPattern(i).nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
                ' GetExtremes fills fLow and fHigh with the price range across the pattern's bars,
                ' and these become the bottom and top of the rectangle drawn from nStartRec to
                ' nEndRec.
                GetExtremes(oDP, tPattern(i).nStartRec, tPattern(i).nEndRec, fLow, fHigh, nEndLowRec, nEndHighRec)
                oPlot.PlotPriceEngulfRect(tPattern(i).nStartRec, tPattern(i).nEndRec, fHigh, fLow, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub
    '=========================================================================
    ' Function will plot specific pattern
    '=========================================================================
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, _
                                             ByVal oIndicatorLib As CIndicatorLibBase, _
                                             ByVal oPlot As CSystemPlotBase, _
                                             ByVal tResult As CPatternBase.TypePatternResult, _
                                             ByVal nStartRec As Integer, _
                                             ByVal nEndRec As Integer)
        Dim sNativeError As String = String.Empty
        Dim fHigh, fLow As Single
        Dim nDirection, nEndLowRec, nEndHighRec As Integer

        Try
            ' -----------------------------------------------------------
            ' We don't have any dates to match anything to
            ' -----------------------------------------------------------
            If _
                oDP Is Nothing OrElse _
                oDP.NumRec = 0 _
            Then
                Exit Sub
            End If
            ' -----------------------------------------------------------
            ' Plot the pattern from tResult
            ' -----------------------------------------------------------
            nDirection = IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)
            ' Only the direction comes from tResult; the rectangle's bar span and price extremes
            ' come from the caller's nStartRec and nEndRec.
            GetExtremes(oDP, nStartRec, nEndRec, fLow, fHigh, nEndLowRec, nEndHighRec)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fHigh, fLow, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub
#End Region

#Region "Insystem Functions"

    ''' <summary>
    ''' Returns False for every index, so neither the box size nor the reversal declared in the
    ''' constructor is reported as editable.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeError As String = String.Empty

            Try
                '> No setup parameters needed for this pattern.
                ParameterEditable = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Produces no measurement values for any range or index; callers receive Nothing rather than
    ''' an array covering the four measurements named in the constructor.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNativeError As String = String.Empty

        Try
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#End Region

End Class
