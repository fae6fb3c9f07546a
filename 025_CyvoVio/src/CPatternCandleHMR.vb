' Detects one-bar hammer and hanging-man candles, judging each bar against the direction of a
' point-and-figure chart. The two scanning methods ask the data provider for a short-term
' point-and-figure calculation built from the box size and reversal parameters, and map its
' columns back onto per-bar directions with PnFToBar. For each qualifying bar they compute candle
' measurements and pass them to the base-class one-bar bullish and bearish routines, which fill
' shared pattern and result arrays. The plotting methods either rescan with FindAllPatterns or
' take a given range, and draw a price rectangle in the direction's display slot. Every public
' member wraps its body in the same filtered handler, which logs native exception details.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.CPatternBase
Imports ZenveLor.modOTError
Imports ZenveLor.modTimeValue
Imports ZenveLor

Public Class CPatternCandleHMR
    Inherits CPatternBase

    ''' <summary>
    ''' Registers the pattern's text, two display slots, two parameters, four measurement names and
    ''' strength settings with the base class. The slot order, Bearish at 0 and Bullish at 1, is
    ''' what the plotting methods rely on when they map a long signal to index 1.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Hammer", "HMR", "Hammer in a falling market and hanging man in a rising one. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Box size is a float with default 1, and reversal is an integer with default 3. Both are
        ' stored as Single, so the scanners truncate the reversal with CInt before using it.
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        ' Supplies five strength entries of 5, paired with the ascending values 0, 2, 4, 6 and 8.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' Passes only when both the box size and the reversal are strictly greater than zero. A zero
    ''' or negative value in either one sets the message and returns False. If the handler catches
    ''' an exception, the function returns its default of False and leaves sErrorDescription
    ''' untouched.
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

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    '***************************************************************************
    '**                  Returns a particular pattern description             ***
    '***************************************************************************
    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Defers entirely to the base class lookup, so the key set is whatever was
                ' registered through InitializeDescription.
                PatternDescription = GetDescription(sKey)
            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '***************************************************************************
    '**                  Returns a particular pattern description             ***
    '***************************************************************************

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            PatternDescriptionFromCode = "Dummy Description"

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '***************************************************************************
    '**                  Returns all pattern codes for the Pattern class      ***
    '***************************************************************************

    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty

        Try
            ' A single-element array, so this class reports exactly one pattern code for both
            ' directions.
            Dim asRet(0) As String
            asRet(0) = "All"
            GetAllPatternCodes = asRet
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '***************************************************************************
    '**                Returns pattern code for a particular key  **************
    '***************************************************************************

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' Keys and codes are treated as identical, and the key is returned unchanged.
            GetPatternCodeFromKey = sKey
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '***************************************************************************
    '**                    FindPatterns in a linked chart's given range     ***
    '***************************************************************************
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
                                    ByVal oIndicatorLib As CIndicatorLibBase, _
                                    ByVal atPrevResults() As TypePatternResult, _
                                    ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()

        Dim sNativeInfo As String = String.Empty

        Try

            '
            '  Define a variation of oDP object with 50% range boxes
            '
            Dim aNextParams(3) As Single
            ' Index 0 is fixed at 2, index 1 is the box size, index 2 is the reversal truncated to
            ' a whole number, and index 3 is the base-class bar count. These four values choose
            ' the point-and-figure calculation.
            aNextParams(0) = 2
            aNextParams(1) = mafParamValue(0)
            aNextParams(2) = CInt(mafParamValue(1))
            aNextParams(3) = mnNumBarsToRun

            ' The cast throws InvalidCastException when the provider is not a COTDPBase. That
            ' exception then goes through the filtered handler below.
            Dim cDPO As COTDPBase = CType(oDP, COTDPBase)

            Dim cCalc As CCalculationsBase = cDPO.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, aNextParams)

            '
            '  Define the P&F chart that the P&F patterns will be found
            '
            Dim aPnFColumns() As CPNFColumn
            Dim aPnFBoxes() As CPNFBox
            Dim nNumOfBoxes, nNumOfColumns As Integer
            Dim aafBoxData()() As Single

            ' All five arguments are output arguments, filled by the calculation with the column
            ' list, the box list, their counts and the per-box data.
            cCalc.PointAndFigureData(aPnFColumns, nNumOfColumns, aPnFBoxes, nNumOfBoxes, aafBoxData)

            ' The scan stops only when both counts are zero. A chart with columns but no boxes, or
            ' boxes but no columns, continues.
            If nNumOfColumns = 0 And nNumOfBoxes = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            ' An empty data series yields Nothing, the same result as an empty chart.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            '
            '  Map the P&F boxes to the bars of the original data
            '
            Dim anBoxType(), anBoxIndex() As Integer
            Dim aenDirection() As enuDirection

            ' Directions are mapped from bar 0 rather than from nStartRec. This way every bar the
            ' loop visits, up to nEndRec, already has an entry in aenDirection.
            PnFToBar(aenDirection, anBoxIndex, anBoxType, aPnFColumns, aPnFBoxes, 0, nEndRec)

            Dim nI As Integer
            Dim fCandleSize As Single
            Dim atPatterns() As TypePatternData
            Dim atResults() As TypePatternResult
            Dim nNumPatterns As Integer

            ' The lower bound of 5 keeps nI - 5 a valid index for ArrTBO. For example, nStartRec =
            ' 2 starts the loop at 5, and nStartRec = 20 starts it at 20.
            For nI = Math.Max(nStartRec, 5) To nEndRec
                '
                '  See first the formation ALL 5 days need to be taking place over a period no greater than the assumed number of days
                '  Check first that the last 5 days are within the last 5 (6?) days.

                If cDPO.ArrTBO(nI) - cDPO.ArrTBO(nI - 5) <= 5 Then

                    '
                    '  First Calculate the candle measurements
                    '
                    Dim afOpen() As Single
                    Dim afClose() As Single
                    Dim afHigh() As Single
                    Dim afLow() As Single

                    Dim fBody, fTopShadow, fBottomShadow As Single
                    Dim fBodyPerc, fTopShadowPerc, fBottomShadowPerc As Single
                    Dim fBodyPerc2, fTopShadowPerc2, fBottomShadowPerc2 As Single
                    Dim fAverage As Single

                    afOpen = oDP.ArrOpen()
                    afClose = oDP.ArrClose()
                    afHigh = oDP.ArrHigh()
                    afLow = oDP.ArrLow()

                    ' Computes the measurements for bar nI only and returns them through the
                    ' output arguments. The two pattern calls that follow use just fCandleSize,
                    ' fTopShadowPerc2 and fTopShadowPerc.
                    CandleMeasurements(afOpen, afClose, afHigh, afLow, fCandleSize, fBody, fTopShadow, fBottomShadow, fBodyPerc, _
                                                    fTopShadowPerc, fBottomShadowPerc, fBodyPerc2, fTopShadowPerc2, _
                                                    fBottomShadowPerc2, fAverage, nI)

                    ' Both directions are tested on every bar. The two calls share atPatterns,
                    ' atResults and nNumPatterns, so matches from both accumulate in the same
                    ' arrays across all iterations.
                    OneBarBullishPatterns(nI, oDP, aenDirection, fCandleSize, fTopShadowPerc2, fTopShadowPerc, msName, NumMeasurements, atPatterns, atResults, nNumPatterns, False)
                    OneBarBearishPatterns(nI, oDP, aenDirection, fCandleSize, fTopShadowPerc2, fTopShadowPerc, msName, NumMeasurements, atPatterns, atResults, nNumPatterns, False)
                End If
            Next

            '
            '  Returns results
            '
            FindPatterns = atResults


        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    '***************************************************************************
    '**                    FindPatterns in a linked chart                    ***
    '***************************************************************************

    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, _
                             ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()

        Dim sNativeInfo As String = String.Empty

        Try
            '
            '  Define the variation of oDP object with 50% range boxes
            '
            Dim aNextParams(3) As Single
            ' Builds the same four calculation parameters as FindPatterns, so both scans look at
            ' an identical point-and-figure chart.
            aNextParams(0) = 2
            aNextParams(1) = mafParamValue(0)
            aNextParams(2) = CInt(mafParamValue(1))
            aNextParams(3) = mnNumBarsToRun

            Dim cDPO As COTDPBase = CType(oDP, COTDPBase)

            Dim cCalc As CCalculationsBase = cDPO.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, aNextParams)

            '
            '  Define the P&F chart that the P&F patterns will be found
            '
            Dim aPnFColumns() As CPNFColumn
            Dim aPnFBoxes() As CPNFBox
            Dim nNumOfBoxes, nNumOfColumns As Integer
            Dim aafBoxData()() As Single

            cCalc.PointAndFigureData(aPnFColumns, nNumOfColumns, aPnFBoxes, nNumOfBoxes, aafBoxData)

            ' Returns Nothing when the chart has neither columns nor boxes, matching the early
            ' exit in FindPatterns.
            If nNumOfColumns = 0 And nNumOfBoxes = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            '
            '  Map the P&F boxes to the bars of the original data
            '
            Dim anBoxType(), anBoxIndex() As Integer
            Dim aenDirection() As enuDirection

            ' Maps directions over the whole series, 0 to NumRec - 1, because this scan covers
            ' every bar rather than a caller's range.
            PnFToBar(aenDirection, anBoxIndex, anBoxType, aPnFColumns, aPnFBoxes, 0, oDP.NumRec - 1)

            Dim nI As Integer
            Dim fCandleSize As Single
            Dim atPatterns() As TypePatternData
            Dim atResults() As TypePatternResult
            Dim nNumPatterns As Integer

            '
            '  Main For loop - finding patterns
            '
            For nI = 5 To oDP.NumRec - 1
                '
                '  See first the formation ALL 5 days need to be taking place over a period no greater than the assumed number of days
                '  Check first that the last 5 days are within the last 5 (6?) days.

                If cDPO.ArrTBO(nI) - cDPO.ArrTBO(nI - 5) <= 5 Then

                    '
                    '  First Calculate the candle measurements
                    '
                    Dim afOpen() As Single
                    Dim afClose() As Single
                    Dim afHigh() As Single
                    Dim afLow() As Single

                    Dim fBody, fTopShadow, fBottomShadow As Single
                    Dim fBodyPerc, fTopShadowPerc, fBottomShadowPerc As Single
                    Dim fBodyPerc2, fTopShadowPerc2, fBottomShadowPerc2 As Single
                    Dim fAverage As Single

                    afOpen = oDP.ArrOpen()
                    afClose = oDP.ArrClose()
                    afHigh = oDP.ArrHigh()
                    afLow = oDP.ArrLow()

                    CandleMeasurements(afOpen, afClose, afHigh, afLow, fCandleSize, fBody, fTopShadow, fBottomShadow, fBodyPerc, _
                                                    fTopShadowPerc, fBottomShadowPerc, fBodyPerc2, fTopShadowPerc2, _
                                                    fBottomShadowPerc2, fAverage, nI)

                    OneBarBullishPatterns(nI, oDP, aenDirection, fCandleSize, fTopShadowPerc2, fTopShadowPerc, msName, NumMeasurements, atPatterns, atResults, nNumPatterns, False)
                    OneBarBearishPatterns(nI, oDP, aenDirection, fCandleSize, fTopShadowPerc2, fTopShadowPerc, msName, NumMeasurements, atPatterns, atResults, nNumPatterns, False)
                End If
            Next

            ' Returns the pattern list rather than the result list that FindPatterns returns.
            ' PlotAllPatterns consumes this list.
            FindAllPatterns = atPatterns
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '***************************************************************************
    '**                    PlotAllPatterns on a chosen plot object          ***
    '***************************************************************************
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase,
                        ByVal oIndicatorLib As CIndicatorLibBase,
                        ByVal oPlot As CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty
        '
        '  Get all PFC_DPB patterns
        '
        Try
            ' Exits before any scan, so an empty series never reaches the point-and-figure
            ' calculation.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            Dim atPatterns() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)

            ' Covers both the Nothing that FindAllPatterns returns on an empty chart and an array
            ' with no entries.
            If atPatterns Is Nothing OrElse atPatterns.Length = 0 Then
                Exit Sub
            End If
            Dim fMin, fMax As Single
            Dim nI, nColor, nLow, nHigh As Integer

            For nI = 0 To atPatterns.Length - 1

                ' Under Option Strict, IIf returns Object, so CInt is needed. A long direction
                ' selects slot 1 (Bullish), and any other value selects slot 0 (Bearish).
                nColor = CInt(IIf(atPatterns(nI).nDirection = enuSignalSign.enuLong, 1, 0))

                ' Fills fMax and fMin with the price extremes between the pattern's start and end
                ' records. These become the rectangle's vertical bounds.
                GetExtremes(oDP, atPatterns(nI).nStartRec, atPatterns(nI).nEndRec, fMax, fMin, nHigh, nLow)
                ' Colour, style and width all depend on direction, as in PlotSpecificPattern.
                oPlot.PlotPriceEngulfRect(atPatterns(nI).nStartRec, atPatterns(nI).nEndRec, fMin, fMax,
                        manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))
            Next

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '***************************************************************************
    '**                PlotSpecificPattern on a chosen plot object        ***
    '***************************************************************************
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase,
                        ByVal oIndicatorLib As CIndicatorLibBase,
                        ByVal oPlot As CSystemPlotBase,
                        ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            Dim nColor, nHigh, nLow As Integer
            Dim fMax, fMin As Single

            ' The direction comes from tResult, but the drawn span comes from the separate
            ' nStartRec and nEndRec arguments.
            nColor = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0))

            ' Uses the same extremes lookup and rectangle call as PlotAllPatterns, so a single
            ' pattern looks identical whichever method draws it.
            GetExtremes(oDP, nStartRec, nEndRec, fMax, fMin, nHigh, nLow)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fMin, fMax,
                        manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '***************************************************************************
    '**                    Get Pattern's parameters made editable            ***
    '***************************************************************************


    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                ' Returns False for every nIndex, so neither parameter is offered for editing.
                ParameterEditable = False

            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '***************************************************************************
    '**             Calculates the system measurements for a valid pattern  ****
    '***************************************************************************


    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, _
                                            ByVal nEndRec As Integer, _
                                            ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                            ByVal oIndicators As CIndicatorLibBase, _
                                            ByVal nIndex As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try

            ' Returns Nothing for every range and index, so callers receive no measurement values
            ' from this class.
            CalculateSystemMeasurements = Nothing

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
