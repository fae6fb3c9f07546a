' Finds double and triple tops and bottoms in bar data by running pivot detection at several fixed
' pivot senses and testing each new set of pivots. The tests cover how close the pivot levels are
' in ATR terms, an anchoring prior move, pivot width, timing symmetry and an optional close
' crossing a pivot level. FindPatterns reads the seven parameters and chooses which sense runs and
' which families (CalcDoubleBottom, CalculateTriple) to execute. Every match is appended to one
' shared result array through AddPattern, whose key stores the pivot sense and length/5.
' FindAllPatterns turns those results into record-indexed pattern data. PlotAllPatterns rebuilds a
' result for each pattern, and PlotSpecificPattern re-runs the pivots over that pattern's bars to
' draw its segments.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternTopBottom
    Inherits CPatternBase

    ''' <summary>
    ''' The order of the names given to InitializeParameters fixes the indexes that FindPatterns and
    ''' PlotSpecificPattern later read through ParameterValue(0) to ParameterValue(6), so reordering
    ''' them silently changes which setting feeds which test.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Tops and Bottoms", "TBM", "Double and triple tops and bottoms from pivot highs and lows, anchored by a prior move and confirmed when price crosses the middle peak or trough.")
        InitializeDisplaySettings(3, New String() {"Pattern", "Bullish", "Bearish"})
        ' Defaults by index: 0 = 7 (all sense groups), 1 = 33 (divided by 33 later, so a 1.0 ATR
        ' band), 2 = 10 (symmetry limit), 3 = 5 (used as a plain multiplier of a price delta), 4 =
        ' 2 (passed on as the width argument), 5 = 14 (bar shift before detection starts), 6 = 1
        ' (crossing test on).
        InitializeParameters(7, New String() {"Pattern Types", "W Sense", "Symmetry Percent", "Anchor Percent", "Pivot Sense", "Width", "Peak Cross"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean}, _
                             New Single() {7, 33, 10, 5, 2, 14, 1})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True}
        ' The enum values behave as bit sets over three sense groups: bit 1 selects the 1.5 run,
        ' bit 2 the 2/2.5 runs and bit 4 the 3/3.5 runs, so 3 = 1+2, 5 = 1+4, 6 = 2+4 and 7 = all
        ' three.
        InitializeParameterEnum(0, New Integer() {1, 2, 3, 4, 5, 6, 7}, New String() {"Double Bottom", "Triple Top", "Double Bottom and Triple Top", "Double Top", "Double Bottom and Double Top", "Triple Top and Double Top", "All"})
        InitializeSystemMeasurements(2, New String() {"Pivot Sense", "Length"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    ''' <summary>
    ''' Limits which detectors FindPatterns runs: enuDouble skips CalculateTriple, enuTriple skips
    ''' CalcDoubleBottom, and enuBoth (the value an unset field holds) runs both.
    ''' </summary>
    Public Enum enuTopBottomType
        enuBoth = 0
        enuDouble = 1
        enuTriple = 2
    End Enum

    ''' <summary>
    ''' Only the length of this array is consulted by ParameterEditable, not its values.
    ''' </summary>
    Private mabParmIsEditable() As Boolean

    ''' <summary>
    ''' Starts at zero (enuBoth) until TopBottomType is set.
    ''' </summary>
    Private mnTopBottomType As enuTopBottomType

    ''' <summary>
    ''' These texts are stored as result descriptions and are compared again in PlotSpecificPattern
    ''' to choose the segments drawn, so changing one changes plotting too.
    ''' </summary>
    Private Const DOUBLE_TOP As String = "Double Top"
    Private Const DOUBLE_BOTTOM As String = "Double Bottom"
    Private Const TRIPLE_TOP As String = "Triple Top"
    Private Const TRIPLE_BOTTOM As String = "Triple Bottom"

    ''' <summary>
    ''' Performs no range checks; it returns True unless an exception is caught, in which case the
    ''' default False is returned.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sSource As String = String.Empty

        Try
            'primitive check only

            ValidParameters = True

            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        Dim sSource As String = String.Empty

        Try

            Dim sDescription As String

            ' Any code other than these four leaves sDescription unassigned, so the caller gets
            ' Nothing.
            Select Case sCode
                Case "DT" : sDescription = DOUBLE_TOP
                Case "DB" : sDescription = DOUBLE_BOTTOM
                Case "TT" : sDescription = TRIPLE_TOP
                Case "TB" : sDescription = TRIPLE_BOTTOM
            End Select

            PatternDescriptionFromCode = sDescription

            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    Public Overrides Function GetAllPatternCodes() As String()

        Dim sSource As String = String.Empty

        Try
            ' Lists the four codes that AddPattern can write into pattern keys.
            Dim asAllCodes(3) As String

            asAllCodes(0) = "DT"
            asAllCodes(1) = "DB"
            asAllCodes(2) = "TT"
            asAllCodes(3) = "TB"

            GetAllPatternCodes = asAllCodes

            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        Dim sSource As String = String.Empty

        Dim sCode As String
        Dim sLibraryID As String
        Dim sTerm As String
        Dim sSubKey As String

        Try
            ' Only the code taken from the third argument position of ParseThePatternKey is
            ' returned; the other parsed parts are discarded.
            ParseThePatternKey(sKey, sTerm, sCode, sLibraryID, sSubKey)
            GetPatternCodeFromKey = sCode
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Stores no validation; any enum value is accepted and takes effect on the next FindPatterns
    ''' call.
    ''' </summary>
    Public Property TopBottomType() As enuTopBottomType
        Get
            Dim sSource As String = String.Empty

            Try
                TopBottomType = mnTopBottomType

                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
        Set(ByVal Value As enuTopBottomType)
            mnTopBottomType = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the parameters and runs the selected detectors in a fixed order: sense 1.5, then 2 and
    ''' 2.5, then 3 and 3.5. Each detector runs doubles before triples. All runs share atResults and
    ''' the nNumPatterns counter, which starts at zero, so results accumulate in run order before
    ''' they are passed to EliminateMultiplePatterns.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()

        Dim sSource As String = String.Empty

        Try
            Dim nBottom As Integer
            Dim nType As Integer
            Dim afClose() As Single
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim af3Day() As Single
            Dim afIndicator() As Single
            Dim afTypicalPrice() As Single
            Dim afATR() As Single
            Dim adDate() As Date
            Dim afOutput() As Single

            ReDim afOutput(nEndRec)
            ReDim af3Day(nEndRec)

            Dim bHorizontalDoubleBottom As Boolean
            Dim bHorizontalTripleTop As Boolean
            Dim bHorizontalDoubleTop As Boolean

            Dim bPeakCross As Boolean
            Dim nShift As Integer
            Dim nNumPatterns As Integer
            Dim nStart As Integer

            Dim nPercentAnchor As Single
            Dim nWSense As Single
            Dim nSymPercent As Single

            Dim nPivotSense As Integer

            bHorizontalDoubleBottom = False
            bHorizontalTripleTop = False
            bHorizontalDoubleTop = False

            ' Index 4 ("Pivot Sense") is later handed to the detectors as their width argument,
            ' while the pivot senses themselves are the literals 1.5 to 3.5 below.
            nType = CInt(Me.ParameterValue(0))
            nShift = CInt(Me.ParameterValue(5))
            nPercentAnchor = Me.ParameterValue(3)
            nWSense = Me.ParameterValue(1)
            nSymPercent = Me.ParameterValue(2)
            nPivotSense = CInt(Me.ParameterValue(4))

            bPeakCross = (Me.ParameterValue(6) <> 0)
            ' Decodes the bit set. For example, nType 6 enables the 2/2.5 group and the 3/3.5
            ' group but not the 1.5 group, and values outside 1 to 7 enable nothing, so the result
            ' is Nothing.
            Select Case nType
                Case 1
                    bHorizontalDoubleBottom = True
                Case 2
                    bHorizontalTripleTop = True

                Case 3
                    bHorizontalDoubleBottom = True
                    bHorizontalTripleTop = True
                Case 4
                    bHorizontalDoubleTop = True

                Case 5
                    bHorizontalDoubleBottom = True
                    bHorizontalDoubleTop = True

                Case 6
                    bHorizontalTripleTop = True
                    bHorizontalDoubleTop = True

                Case 7
                    bHorizontalDoubleBottom = True
                    bHorizontalTripleTop = True
                    bHorizontalDoubleTop = True
            End Select

            'calculate number of data points

            nBottom = nEndRec - nStartRec + 1

            'add on the shift to get where the valid data starts
            nStart = nStartRec + nShift

            'make sure we have enough data
            If nStart >= nEndRec Then
                ' With the default shift of 14 and nStartRec 0, at least 16 records (nEndRec 15)
                ' are needed before any detection happens.
                FindPatterns = Nothing
                Exit Function
            End If

            'set convenient pointers to the OHLC data
            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            afClose = oDP.ArrClose
            adDate = oDP.ArrDate

            'initialize the indicators from start to endrec
            If Not CInitPat.bInitIndicators(afHigh, afLow, afClose, afIndicator, afATR, afTypicalPrice, nStartRec, nBottom, nStart, nShift, oIndicatorLib) Then
                ' If the indicator arrays (ATR and typical price) cannot be built, no detection
                ' runs at all.
                FindPatterns = Nothing
                Exit Function
            End If

            ' Single run at pivot sense 1.5; the value 1.5 is also stored in each result's
            ' measurements and key.
            If bHorizontalDoubleBottom = True Then
                ' The TopBottomType checks are independent, so enuBoth passes both and runs each
                ' family once per sense.
                If mnTopBottomType <> enuTopBottomType.enuTriple Then
                    ' nWSense / 33 turns the W Sense setting into an ATR multiple, so 33 gives 1.0
                    ' and 66 gives 2.0, and nPivotSense fills the nWidth argument.
                    CalcDoubleBottom(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 1.5, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                End If
                If mnTopBottomType <> enuTopBottomType.enuDouble Then
                    CalculateTriple(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 1.5, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                End If
            End If

            ' Two runs at senses 2 and 2.5. Each run repeats pivot detection from nStart, so the
            ' same formation found at both senses is recorded twice until
            ' EliminateMultiplePatterns receives the array.
            If bHorizontalTripleTop = True Then
                If mnTopBottomType <> enuTopBottomType.enuTriple Then
                    CalcDoubleBottom(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 2, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                    CalcDoubleBottom(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 2.5, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                End If
                If mnTopBottomType <> enuTopBottomType.enuDouble Then
                    CalculateTriple(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 2, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                    CalculateTriple(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 2.5, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                End If
            End If

            ' Two runs at senses 3 and 3.5, following the same rules as the groups above.
            If bHorizontalDoubleTop = True Then
                If mnTopBottomType <> enuTopBottomType.enuTriple Then
                    CalcDoubleBottom(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 3, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                    CalcDoubleBottom(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 3.5, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                End If
                If mnTopBottomType <> enuTopBottomType.enuDouble Then
                    CalculateTriple(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 3, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                    CalculateTriple(afHigh, afLow, afClose, afATR, afTypicalPrice, adDate, atResults, nPercentAnchor, 3.5, nWSense / 33, nSymPercent, nPivotSense, nStart, nEndRec, bPeakCross, nNumPatterns)
                End If
            End If

            ' atResults is still Nothing here only when no run called AddPattern.
            If atResults Is Nothing Then
                Return Nothing
            Else
                FindPatterns = EliminateMultiplePatterns(atResults)
            End If

            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Scans every record (0 to NumRec-1) and converts each result into TypePatternData. Record
    ''' indexes are recovered from the dates, and the slope and time codes are recovered from the
    ''' measurements that AddPattern stored.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()

        Dim sSource As String = String.Empty

        Try
            Dim tData() As TypePatternData ' the list of found patterns being returned
            Dim tAllResults() As TypePatternResult ' the results array from the find pattern function
            Dim tResult As TypePatternResult ' single result of an item being extracted from the tAllResults()
            Dim nNumResults As Integer ' number of items found ( = tAllResults.len - 1)

            ' tAllResults is Nothing when passed in, so FindPatterns starts from an empty array.
            tAllResults = FindPatterns(oDP, oIndicatorLib, tAllResults, 0, oDP.NumRec - 1)

            If tAllResults Is Nothing Then
                Return Nothing
            End If

            ' make correct length
            ReDim Preserve tData(tAllResults.Length - 1)

            ' nNumResults starts at zero and advances once per result, so tData keeps the order of
            ' tAllResults.
            For Each tResult In tAllResults

                ' fill the structure
                tData(nNumResults).nType = enuPatternType.enuPatternFormed        ' Type doesn't change if autoextend is on
                ' The indexes come from date lookups, so the pattern's bars depend on
                ' FindRecordByDate matching the stored dates.
                tData(nNumResults).nStartRec = oDP.FindRecordByDate(tResult.dStartDate) ' retrieve start record of pattern
                tData(nNumResults).dStartDate = tResult.dStartDate          ' Copy over start date
                tData(nNumResults).nEndRec = oDP.FindRecordByDate(tResult.dEndDate)     ' retrieve end record of pattern
                tData(nNumResults).dEndDate = tResult.dEndDate              ' Copy over end date
                tData(nNumResults).nDirection = tResult.nDirection                ' Copy over direction
                tData(nNumResults).nTerm = enuTerm.enuTermMedium               ' Default


                ' now for pattern specific data

                tData(nNumResults).sPatternCode = GetPatternCodeFromKey(tResult.sPatternKey)    ' Get abbreviation of pattern
                ' Measurement 0 holds the pivot sense (for example 2.5), which PlotAllPatterns
                ' passes back into the key.
                tData(nNumResults).sSlopeCode = tResult.afMeasurements(0).ToString
                ' Measurement 1 holds the bar length. Dividing by 5 with CInt rounding matches the
                ' key AddPattern built; for example, a length of 23 gives 4.6, which rounds to 5.
                tData(nNumResults).sTimeCode = CInt(tResult.afMeasurements(1) / 5).ToString   ' get time

                nNumResults += 1 ' increment our number of patterns

            Next

            Return tData

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Calls the FindAllPatterns() to generate a list of all found patterns, then loops through that list and plots each individual pattern  
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim sSource As String = String.Empty

        Try
            Dim tData() As TypePatternData
            Dim nBar As Integer

            Dim tResult As TypePatternResult


            ' An empty or missing data provider ends plotting before any detection runs.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            ' This runs the full detection again over all records, so plotting costs the same as
            ' FindAllPatterns.
            tData = FindAllPatterns(oDP, oIndicatorLib)

            If tData Is Nothing OrElse tData.Length = 0 Then
                Exit Sub
            End If

            For nBar = 0 To tData.Length - 1

                With tData(nBar)
                    ' The dates, direction, description and key are rebuilt from the pattern data.
                    ' Every other field of tResult keeps its default value, and the bar range is
                    ' passed separately.
                    tResult = Nothing
                    tResult.nDirection = .nDirection
                    tResult.dStartDate = .dStartDate
                    tResult.dEndDate = .dEndDate
                    ' Rebuilding the description from the code lets PlotSpecificPattern tell
                    ' doubles from triples; a code missing from PatternDescriptionFromCode gives
                    ' Nothing and is drawn as a double.
                    tResult.sDescription = PatternDescriptionFromCode(.sPatternCode)
                    ' The key carries the pivot sense in sSlopeCode, which PlotSpecificPattern
                    ' parses back to repeat pivot detection at the same sense.
                    tResult.sPatternKey = MakePatternKey(.nTerm, .sPatternCode, .sSlopeCode, .sTimeCode)

                    ' Passes the pattern's own start and end records as the bar range, so pivots
                    ' are re-run only across the pattern.
                    PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, .nStartRec, .nEndRec)

                    tResult = Nothing

                End With

            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats pivot detection from nStartRec plus the shift up to nEndRec, using the pivot sense
    ''' from the key. At the first pivot event on the bar whose date equals the pattern end date, it
    ''' draws the pattern's connecting segments and returns. If no pivot fires on that bar, nothing
    ''' is drawn.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sSource As String = String.Empty

        'data arrays
        Dim afATR() As Single
        Dim afClose() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afIndicator() As Single
        Dim afTypicalPrice() As Single

        Dim nNumPivots As Integer
        'pivot detection variables
        Dim bPolarity As Boolean
        Dim afPivotData() As Single
        Dim afFiltered() As Single
        Dim fPivotValue As Single
        Dim nLastPivotNum As Integer
        Dim nPivotCounter As Integer
        Dim nPivotCount() As Integer
        Dim nPivotTime() As Integer
        Dim afSeg_X_Values() As Integer
        Dim afSeg_Y_Values() As Single
        Dim nLineType As Integer
        Dim bPeakCross As Boolean
        Dim nShift As Integer
        Dim nStartArrayIndex As Integer
        Dim nNumBarsOnChart As Integer 'number of bars that will plot on screen...this is nEndRec - nStartRec + 1

        Dim nLoop As Integer
        Dim nFirstDataPoint As Integer

        Dim sTerm As String
        Dim sLibraryKey As String
        Dim sSubKey As String
        Dim sCode As String

        Try
            'define the number of pivots
            'the more pivots we define, the more flexible the pattern recognition, though the slower the run time

            nNumPivots = 3

            ' Each array is sized nNumPivots + 1 (indexes 0 to 3), and the triple branch below
            ' reads index 2.
            ReDim afFiltered(nNumPivots)
            ReDim afPivotData(nNumPivots)
            ReDim nPivotTime(nNumPivots)
            ReDim nPivotCount(nNumPivots)
            ReDim afSeg_X_Values(1)
            ReDim afSeg_Y_Values(1)

            ' Reads the same shift parameter (index 5) that FindPatterns uses, so detection starts
            ' at the same offset from the range start.
            nShift = CInt(Me.ParameterValue(5))
            nNumBarsOnChart = nEndRec - nStartRec + 1
            nStartArrayIndex = nStartRec + nShift

            'make sure we have enough data
            If nStartArrayIndex >= nEndRec Then
                ' The range must be longer than the shift; otherwise nothing is drawn.
                Exit Sub
            End If

            'set convenient pointers to the OHLC data

            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            afClose = oDP.ArrClose


            ' By argument position, afPivotData fills the slot that CalcDoubleBottom fills with
            ' abPolarity (the levels its bottom tests read with nPivotCount indexes). afFiltered
            ' fills the slot of CalcDoubleBottom's afPivotData (read with nPivotTime indexes).
            Call CPivots.bInitializePivots(afHigh, afLow, afClose, nLastPivotNum, fPivotValue, nPivotCounter, nPivotCount, afPivotData, nPivotTime, afFiltered, bPolarity, nNumPivots, nStartArrayIndex)

            'find first data point
            nFirstDataPoint = oDP.FindRecordByDate(tResult.dStartDate)

            'if the dates are in range and the pattern date is proper
            If nEndRec <= nStartArrayIndex OrElse nFirstDataPoint < 0 Then
                ' A start date that FindRecordByDate cannot resolve (a negative index) stops
                ' plotting.
                Exit Sub
            End If

            bPeakCross = (Me.ParameterValue(6) <> 0)

            ' The value parsed into sSubKey is converted with CSng and used as the pivot sense for
            ' bCalculatePivots, so it must be numeric text.
            ParseThePatternKey(tResult.sPatternKey, sLibraryKey, sTerm, sSubKey, sCode)

            'initialize the indicators from start to endrec
            If Not CInitPat.bInitIndicators(afHigh, afLow, afClose, afIndicator, afATR, afTypicalPrice, nStartRec, nNumBarsOnChart, nStartArrayIndex, nShift, oIndicatorLib) Then
                Exit Sub
            End If

            'start the loop for pivot detection
            For nLoop = nStartArrayIndex + 1 To nEndRec
                'calculate pivots starting at shift...from nStartRec + shift to nEndRec : That will make sure we have the data
                If CPivots.bCalculatePivots(afHigh(nLoop), afLow(nLoop), afClose(nLoop), afTypicalPrice, nLoop, nLastPivotNum, fPivotValue, nPivotCounter, nPivotCount, afPivotData, nPivotTime, afFiltered, CSng(sSubKey), bPolarity, afATR) Then
                    ' Only the pivot event on the pattern's end bar is drawn; events on earlier
                    ' bars are skipped. The end record is looked up again on every pivot event.
                    If nLoop = oDP.FindRecordByDate(tResult.dEndDate) Then  'select record on chart...since pivot may have left-spanned it
                        'for each of the pivots, we plot from the absolute low (high)
                        afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotCount(0), nPivotTime(0)))
                        ' For a long pattern, the first segment runs from (nPivotCount(0),
                        ' afPivotData(0)) to the close at nLoop. For a short pattern it runs from
                        ' (nPivotTime(0), afFiltered(0)).
                        afSeg_X_Values(1) = nLoop
                        afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afPivotData(0), afFiltered(0)))
                        afSeg_Y_Values(1) = afClose(nLoop)
                        'select appropriate plotting style
                        nLineType = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 2))
                        'do the plotting
                        oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))
                        'offset the first pivot by 1
                        afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotCount(1), nPivotTime(1)))
                        ' The second segment joins the index-1 pair of one array to the index-0
                        ' pair of the other array.
                        afSeg_X_Values(1) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(0), nPivotCount(0)))
                        afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afPivotData(1), afFiltered(1)))
                        afSeg_Y_Values(1) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(0), afPivotData(0)))
                        'replot
                        oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))
                        ' The third segment joins the two index-0 pairs in the direction opposite
                        ' to the previous segment.
                        afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(0), nPivotCount(0)))
                        afSeg_X_Values(1) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotCount(0), nPivotTime(0)))
                        afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(0), afPivotData(0)))
                        afSeg_Y_Values(1) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afPivotData(0), afFiltered(0)))
                        oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))
                        ' Both branches select the index-1 pair of the opposite array as the start
                        ' of the next segment.
                        If tResult.sDescription = DOUBLE_BOTTOM OrElse tResult.sDescription = DOUBLE_TOP Then
                            afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(1), nPivotCount(1)))
                            afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(1), afPivotData(1)))
                        Else
                            afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(1), nPivotCount(1))) 'second occurence in the array
                            afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(1), afPivotData(1))) 'value for second pivot
                        End If
                        ' The segment ends at the index-1 pair of the first array, so the segments
                        ' form one connected zigzag.
                        afSeg_X_Values(1) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotCount(1), nPivotTime(1)))
                        afSeg_Y_Values(1) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afPivotData(1), afFiltered(1)))
                        oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))

                        ' Triples draw two more segments reaching index 2 and return, so they
                        ' never get the peak-cross line.
                        If tResult.sDescription = TRIPLE_BOTTOM OrElse tResult.sDescription = TRIPLE_TOP Then
                            afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotCount(2), nPivotTime(2)))
                            afSeg_X_Values(1) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(1), nPivotCount(1)))
                            afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afPivotData(2), afFiltered(2)))
                            afSeg_Y_Values(1) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(1), afPivotData(1)))
                            oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))

                            ' draw a segment to the last pivot of the triple bottom
                            afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(2), nPivotCount(2)))
                            afSeg_X_Values(1) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotCount(2), nPivotTime(2)))
                            afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(2), afPivotData(2)))
                            afSeg_Y_Values(1) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afPivotData(2), afFiltered(2)))
                            oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))

                            ' Leaves without the anchor line drawn for doubles.
                            Exit Sub
                        End If
                        ' The level line is horizontal: both ends use the index-0 level of the
                        ' opposite array, from that pivot's bar to nLoop.
                        If bPeakCross Then
                            'draw an anchor
                            afSeg_X_Values(0) = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, nPivotTime(0), nPivotCount(0)))
                            ' The line ends at the current bar, which is the pattern's end bar.
                            afSeg_X_Values(1) = nLoop
                            afSeg_Y_Values(0) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(0), afPivotData(0)))
                            afSeg_Y_Values(1) = CSng(IIf(tResult.nDirection = enuSignalSign.enuLong, afFiltered(0), afPivotData(0)))
                            ' Style index 0 is used here; indexes 1 and 2 (long and short lines
                            ' above) match the order of the "Bullish" and "Bearish" names given to
                            ' InitializeDisplaySettings.
                            oPlot.PlotPricePolyLine(afSeg_X_Values, afSeg_Y_Values, 2, manLineColor(0), manLineStyle(0), manLineWidth(0))
                        End If

                        ' Returning here means at most one set of lines is drawn per call.
                        Exit Sub
                    End If
                End If
            Next

            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scans nStart+1 to nEndRec with three-pivot history. At each pivot event it tests for a
    ''' double bottom (nLastPivot = 1) or a double top (nLastPivot = -1); the two can never both
    ''' pass on the same event. A pattern is recorded only while bUpTrend is True, and recording
    ''' clears it. Results go through AddPattern using the shared counter.
    ''' </summary>
    Private Sub CalcDoubleBottom(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afATR() As Single, ByVal afTypicalPrice() As Single, ByVal adDate() As Date, ByRef atResults() As TypePatternResult, ByVal fAnchor As Single, ByVal fPivotSense As Single, ByVal fWSense As Single, ByVal fCenterSym As Single, ByVal nWidth As Integer, ByVal nStart As Integer, ByVal nEndRec As Integer, ByVal bPeakCross As Boolean, ByRef nPatterns As Integer)

        ' Arrays are sized NUM_PIVOTS + 1 (indexes 0 to 3), but only indexes 0 and 1 are read
        ' below.
        Const NUM_PIVOTS As Integer = 3

        Dim afPivotData(NUM_PIVOTS) As Single
        Dim abPolarity(NUM_PIVOTS) As Single
        Dim nPivotTime(NUM_PIVOTS) As Integer
        Dim nPivotCount(NUM_PIVOTS) As Integer

        Dim bIsBottom As Boolean
        Dim bIsTop As Boolean
        Dim bUpTrend As Boolean

        Dim nLastPivot As Integer

        Dim fPivotValue As Single

        Dim nPivotCtr As Integer
        Dim nTime As Integer

        Dim nSecondLowerLow As Integer
        Dim nSecondHigherHigh As Integer
        Dim fAnchoredDownPriceMove As Single
        Dim fAnchoredUpPriceMove As Single
        Dim fLastLow As Single
        Dim fLastHigh As Single
        Dim fLowPriceDelta As Single
        Dim fHighPriceDelta As Single

        Dim fLastPivotHigh As Single
        Dim fPivotHighDelta As Single

        ' In this argument order, nPivotCount/abPolarity are read by the bottom tests and
        ' nPivotTime/afPivotData by the top tests.
        Call CPivots.bInitializePivots(afHigh, afLow, afClose, nLastPivot, fPivotValue, nPivotCtr, nPivotCount, abPolarity, nPivotTime, afPivotData, bUpTrend, NUM_PIVOTS, nStart)

        ' Starting at nStart + 1 keeps afClose(nTime - 1) in range for the crossing test.
        For nTime = nStart + 1 To nEndRec

            'calculate pivots starting at shift...from nstart to nEndRec : That will make sure we have the data
            If CPivots.bCalculatePivots(afHigh(nTime), afLow(nTime), afClose(nTime), afTypicalPrice, nTime, nLastPivot, fPivotValue, nPivotCtr, nPivotCount, abPolarity, nPivotTime, afPivotData, fPivotSense, bUpTrend, afATR) Then
                ' fLastHigh is the bar span between the two latest nPivotCount entries. It serves
                ' as the double-bottom length and as the symmetry denominator.
                fLastHigh = nPivotCount(0) - nPivotCount(1)
                fLastPivotHigh = nPivotTime(0) - nPivotTime(1)
                ' fLastLow is the midpoint bar of those two entries; the Single division keeps the
                ' half bar.
                fLastLow = nPivotCount(0) + nPivotCount(1)
                fLastLow = fLastLow / 2

                fPivotHighDelta = nPivotTime(0) + nPivotTime(1)
                fPivotHighDelta = fPivotHighDelta / 2

                ' Takes the larger of the two distances from afPivotData(0) down to the two
                ' abPolarity levels. For example, afPivotData(0)=105, abPolarity(0)=100 and
                ' abPolarity(1)=101 give max(4, 5) = 5.
                fLowPriceDelta = Math.Max(afPivotData(0) - abPolarity(1), afPivotData(0) - abPolarity(0))
                fHighPriceDelta = Math.Max(afPivotData(0) - abPolarity(0), afPivotData(1) - abPolarity(1))
                ' fAnchor multiplies the delta without any division by 100, so the default 5 and a
                ' delta of 5 make a move of 25. The long threshold would then be abPolarity(1) +
                ' 25.
                fAnchoredDownPriceMove = fAnchor * fLowPriceDelta ' increasing this value decreases likelihood of finding DB's
                fAnchoredUpPriceMove = fAnchor * fHighPriceDelta ' increasing this value decreases likelihood of finding DT's
                ' The two abPolarity levels must lie within fWSense ATRs of each other, using the
                ' ATR at the nPivotCount(1) bar. For example, levels 100 and 100.6 pass with ATR 1
                ' and fWSense 1.
                bIsBottom = ((nLastPivot = 1) And (Math.Abs(abPolarity(0) - abPolarity(1)) < fWSense * afATR(nPivotCount(1)))) 'find double dips
                ' On success bGoodLongAnchor fills nSecondLowerLow, which becomes the pattern's
                ' start date index.
                If bIsBottom AndAlso CAnchor.bGoodLongAnchor(nPivotCount, abPolarity, nPivotTime, afPivotData, abPolarity(1) + fAnchoredDownPriceMove, 250, 1, nSecondLowerLow) Then
                    bIsBottom = True
                Else
                    bIsBottom = False
                End If
                'ok we have a bottom
                bIsBottom = bIsBottom And CAnchor.bGoodPivotWidth(nPivotCount, nPivotTime, nTime, nWidth, 2)
                ' Symmetry test: for nPivotCount entries 40 and 20 (span 20, midpoint 30),
                ' nPivotTime(0)=32 gives |30-32|*50/20 = 5, which passes a limit of 10, while 36
                ' gives 15 and fails. A zero span makes the Single result infinite or NaN, so the
                ' test fails.
                bIsBottom = bIsBottom AndAlso ((Math.Abs(fLastLow - nPivotTime(0)) * 50 / fLastHigh) < fCenterSym)
                ' Requires the previous close below afPivotData(0) and the current close above it.
                ' Equal closes do not count.
                If bPeakCross Then
                    bIsBottom = bIsBottom And (afClose(nTime - 1) < afPivotData(0)) And (afClose(nTime) > afPivotData(0))
                End If

                ' Mirror of the bottom band test, applied to the two afPivotData levels with the
                ' same ATR bar.
                bIsTop = ((nLastPivot = -1) And (Math.Abs(afPivotData(0) - afPivotData(1)) < fWSense * afATR(nPivotCount(1))))
                If bIsTop AndAlso CAnchor.bGoodShortAnchor(nPivotCount, abPolarity, nPivotTime, afPivotData, afPivotData(1) - fAnchoredUpPriceMove, 250, 1, nSecondHigherHigh) Then
                    bIsTop = True
                Else
                    bIsTop = False
                End If
                ' The time-based symmetry check that follows mirrors the bottom one, using the
                ' nPivotTime midpoint against nPivotCount(0) over the nPivotTime span.
                bIsTop = bIsTop And CAnchor.bGoodPivotWidth(nPivotCount, nPivotTime, nTime, nWidth, 2)
                'we have our values this chunk should do the filtering when we are coming from the top...
                bIsTop = bIsTop And (Math.Abs(fPivotHighDelta - nPivotCount(0)) * 50 / fLastPivotHigh < fCenterSym)
                ' Requires the current close below abPolarity(0) and the previous close above it.
                If bPeakCross Then
                    bIsTop = bIsTop And (afClose(nTime) < abPolarity(0)) And (afClose(nTime - 1) > abPolarity(0))
                End If
                ' ElseIf order matters only in form, since nLastPivot selects at most one of
                ' bIsBottom and bIsTop.
                If (bIsBottom And bUpTrend) Then
                    ' Stores direction 1, the pivot sense, and the nPivotCount span as length. The
                    ' double top below stores -1 and the nPivotTime span.
                    AddPattern(atResults, nPatterns, DOUBLE_BOTTOM, "DB", adDate(nSecondLowerLow), adDate(nTime), 1, fPivotSense, CInt(fLastHigh))
                    bUpTrend = False
                ElseIf (bIsTop And bUpTrend) Then
                    AddPattern(atResults, nPatterns, DOUBLE_TOP, "DT", adDate(nSecondHigherHigh), adDate(nTime), -1, fPivotSense, CInt(fLastPivotHigh))
                    bUpTrend = False

                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Same scan as CalcDoubleBottom with four-pivot arrays. It requires three levels of one kind
    ''' near their extreme, the two levels between them near each other, an anchor, a width over
    ''' three pivots, and a centred middle pivot. bBottom gates recording and is cleared on each
    ''' pattern.
    ''' </summary>
    Private Sub CalculateTriple(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afATR() As Single, ByVal afTypicalPrice() As Single, ByVal adDate() As Date, ByRef atResults() As TypePatternResult, ByVal fAnchor As Single, ByVal fPivotSense As Single, ByVal fWSense As Single, ByVal fCenterSym As Single, ByVal nWidth As Integer, ByVal nStart As Integer, ByVal nEndRec As Integer, ByVal bCross As Boolean, ByRef nPatterns As Integer)

        'pattern counters and lists
        Const NUM_PIVOTS As Integer = 4

        Dim nLoopVar As Integer
        Dim nIf As Integer

        Dim afPivotData(NUM_PIVOTS) As Single
        Dim abPolarity(NUM_PIVOTS) As Single
        Dim nPivotTime(NUM_PIVOTS) As Integer
        Dim nPivotCount(NUM_PIVOTS) As Integer

        Dim bBottom As Boolean
        Dim bIsBottom As Boolean
        Dim bIsTop As Boolean

        Dim nLastPivot As Integer

        Dim fPivotValue As Single

        Dim nPivotCtr As Integer

        Dim nTrippleBottomLow As Integer
        Dim nTrippleTopHigh As Integer
        Dim fLowValue As Single
        Dim fHighValue As Single

        Call CPivots.bInitializePivots(afHigh, afLow, afClose, nLastPivot, fPivotValue, nPivotCtr, nPivotCount, abPolarity, nPivotTime, afPivotData, bBottom, NUM_PIVOTS, nStart)

        For nLoopVar = nStart + 1 To nEndRec

            If CPivots.bCalculatePivots(afHigh(nLoopVar), afLow(nLoopVar), afClose(nLoopVar), afTypicalPrice, nLoopVar, nLastPivot, fPivotValue, nPivotCtr, nPivotCount, abPolarity, nPivotTime, afPivotData, fPivotSense, bBottom, afATR) Then

                ' Seeds the extremes with index 0; the loop below extends them over indexes 1 and
                ' 2 only.
                fHighValue = afPivotData(0)
                fLowValue = abPolarity(0)

                ' NUM_PIVOTS - 2 = 2, so three levels of each kind are compared.
                For nIf = 1 To NUM_PIVOTS - 2
                    fHighValue = Math.Max(fHighValue, afPivotData(nIf))
                    fLowValue = Math.Min(fLowValue, abPolarity(nIf))
                Next

                ' Each of the three abPolarity levels must be within fWSense ATRs of the lowest.
                ' For example, lows 100, 100.6 and 99.8 with ATR 1 give distances 0.2, 0.8 and 0,
                ' which all pass.
                bIsBottom = ((nLastPivot = 1) And (Math.Abs(abPolarity(0) - fLowValue) < fWSense * afATR(nPivotCount(1))))
                bIsBottom = bIsBottom And (Math.Abs(abPolarity(1) - fLowValue) < fWSense * afATR(nPivotCount(1))) And (Math.Abs(abPolarity(2) - fLowValue) < fWSense * afATR(nPivotCount(1)))

                ' The anchor threshold is abPolarity(1) plus fAnchor times its distance to
                ' afPivotData(0), with 100 and 2 passed where the double check passes 250 and 1.
                bIsBottom = (bIsBottom And CAnchor.bGoodLongAnchor(nPivotCount, abPolarity, nPivotTime, afPivotData, abPolarity(1) + fAnchor * (afPivotData(0) - abPolarity(1)), 100, 2, nTrippleBottomLow))
                ' The two highs between the lows must also be within the band, here using the ATR
                ' at the nPivotTime(0) bar.
                bIsBottom = bIsBottom And (Math.Abs(afPivotData(0) - afPivotData(1)) < fWSense * afATR(nPivotTime(0)))
                bIsBottom = bIsBottom And CAnchor.bGoodPivotWidth(nPivotCount, nPivotTime, nLoopVar, nWidth, 3)
                ' The middle nPivotCount must sit near the midpoint of entries 0 and 2. For
                ' example, 60, 45 and 28 give a midpoint of 44 and |45-44|/32 = 0.031, which is
                ' below 10/100. The "/" yields Double, so a zero span gives Infinity or NaN
                ' instead of throwing.
                bIsBottom = bIsBottom And (Math.Abs((nPivotCount(1) - (nPivotCount(0) + nPivotCount(2)) / 2) / (nPivotCount(0) - nPivotCount(2))) < (fCenterSym / 100))

                ' Top version: the three afPivotData levels must each be within the band of the
                ' highest.
                bIsTop = ((nLastPivot = -1) And (Math.Abs(afPivotData(0) - fHighValue) < fWSense * afATR(nPivotCount(1))))
                bIsTop = bIsTop And (Math.Abs(afPivotData(1) - fHighValue) < fWSense * afATR(nPivotCount(1))) And (Math.Abs(afPivotData(2) - fHighValue) < fWSense * afATR(nPivotCount(1)))
                ' The short threshold sits below afPivotData(1) by fAnchor times its distance to
                ' abPolarity(0).
                bIsTop = bIsTop And CAnchor.bGoodShortAnchor(nPivotCount, abPolarity, nPivotTime, afPivotData, afPivotData(1) - fAnchor * (afPivotData(1) - abPolarity(0)), 100, 2, nTrippleTopHigh)
                bIsTop = bIsTop And (Math.Abs(abPolarity(0) - abPolarity(1)) < fWSense * afATR(nPivotCount(0)))
                bIsTop = bIsTop And CAnchor.bGoodPivotWidth(nPivotCount, nPivotTime, nLoopVar, nWidth, 3)
                bIsTop = bIsTop And (Math.Abs((nPivotTime(1) - (nPivotTime(0) + nPivotTime(2)) / 2) / (nPivotTime(0) - nPivotTime(2))) < (fCenterSym / 100))

                ' The crossing rules are the same as in the double case, applied to the most
                ' recent pivot levels.
                If bCross Then
                    bIsBottom = (bIsBottom) And (afClose(nLoopVar - 1) < afPivotData(0)) And (afClose(nLoopVar) > afPivotData(0))
                    bIsTop = (bIsTop) And afClose(nLoopVar) < abPolarity(0) And afClose(nLoopVar - 1) > abPolarity(0)
                End If

                'ok that should do it for bottoms
                'matching test

                If bIsBottom And bBottom Then
                    ' Length is the nPivotCount span between entries 0 and 1, and the start comes
                    ' from the anchor check's output index.
                    AddPattern(atResults, nPatterns, TRIPLE_BOTTOM, "TB", adDate(nTrippleBottomLow), adDate(nLoopVar), 1, fPivotSense, nPivotCount(0) - nPivotCount(1))
                    ' Clearing bBottom blocks further triples in this run until it becomes True
                    ' again.
                    bBottom = False
                ElseIf (bIsTop And bBottom) Then
                    ' Top length uses the nPivotTime span, mirroring the bottom case.
                    AddPattern(atResults, nPatterns, TRIPLE_TOP, "TT", adDate(nTrippleTopHigh), adDate(nLoopVar), -1, fPivotSense, nPivotTime(0) - nPivotTime(1))
                    bBottom = False
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Appends one result at index nNumPatterns and advances the counter. Because atResults and
    ''' nNumPatterns are ByRef through the detectors, every run in FindPatterns writes into the same
    ''' growing array.
    ''' </summary>
    Private Sub AddPattern(ByRef atResults() As TypePatternResult, ByRef nNumPatterns As Integer, _
                    ByVal sDescription As String, _
                    ByVal sCode As String, _
                    ByVal dStartDate As Date, _
                    ByVal dEndDate As Date, _
                    ByVal nDirection As enuSignalSign, _
                    ByVal fPivotSense As Single, _
                    ByVal nLength As Integer)

        ' ReDim Preserve grows the array by one entry each call; on the first call, with Nothing,
        ' it creates a one-element array.
        ReDim Preserve atResults(nNumPatterns)
        ' afMeasurements gets NumMeasurements + 1 slots; indexes 0 and 1 are filled below.
        ReDim atResults(nNumPatterns).afMeasurements(NumMeasurements)

        atResults(nNumPatterns).sPatternName = msName
        atResults(nNumPatterns).dStartDate = dStartDate
        atResults(nNumPatterns).dEndDate = dEndDate
        atResults(nNumPatterns).dFormDate = dEndDate
        atResults(nNumPatterns).nDirection = nDirection
        atResults(nNumPatterns).nType = enuPatternType.enuPatternFormed
        ' Slot 0 is the pivot sense and slot 1 the bar length; FindAllPatterns reads both back to
        ' build its codes.
        atResults(nNumPatterns).afMeasurements(0) = fPivotSense
        atResults(nNumPatterns).afMeasurements(1) = nLength
        Dim nPatternTerm As enuTerm = enuTerm.enuTermMedium
        atResults(nNumPatterns).nTerm = nPatternTerm
        atResults(nNumPatterns).sDescription = sDescription
        ' The time part is CInt(nLength / 5), for example 23 bars giving 5, and the slope part is
        ' the sense as text. This matches how PlotAllPatterns rebuilds the key.
        Dim sKey As String = MakePatternKey(nPatternTerm, sCode, fPivotSense.ToString, CInt(nLength / 5).ToString)
        atResults(nNumPatterns).sPatternKey = sKey
        atResults(nNumPatterns).bCPRM3 = True
        nNumPatterns = nNumPatterns + 1

    End Sub

    ''' <summary>
    ''' Returns True for any index inside the array's bounds and False outside them, whatever the
    ''' array holds.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            'returns whether or not the corresponding parameter
            'should be editable in the UI
            Dim sSource As String = String.Empty

            Try

                ' Or evaluates both tests, which is harmless here since neither has side effects.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                    Exit Property
                End If

                ParameterEditable = True

                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' This pattern supplies no system measurements; the result is always Nothing.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sSource As String = String.Empty

        Try
            'no patterns
            CalculateSystemMeasurements = Nothing

            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Always False, so the term stored in results (always medium) is not offered as a choice.
    ''' </summary>
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Dim sSource As String = String.Empty

            Try
                UsesTerm = False

                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
    End Property


End Class
