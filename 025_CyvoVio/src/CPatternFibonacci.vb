Imports ZenveLor.PatternFunctions110
Imports ZenveLor.PriceChartFunctions110
Imports ZenveLor
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports System.Math
Imports System.Drawing
''' <summary>
''' Finds 38, 50 and 62 percent retracement patterns in point-and-figure data. It compares each
''' box's position in its column with a column box count at an exact ratio, and requires a later
''' close within mafParamValue(3) bars to confirm.
''' </summary>
Public Class CPatternFibonacci
    Inherits ZenveLor.CPatternBase

    Public Sub New()
        InitializeDescription("Fibonacci", "FIB", "38, 50 and 62 percent retracements of a point-and-figure column, confirmed by a later close, over box sizes from 0.1 to 2.3.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(10, New String() {"38% Minimum Boxes", "50% Minimum Boxes", "62% Minimum Boxes", "Confirmation Bars", "Minimum Span", "Box Size", "Reversal", "Ratio", "Minimum Length", "Maximum Length"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {3, 4, 5, 5, 3, 0.1, 3, enuRatio.All, 5, 100})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, False, True, True, True, True}
        InitializeParameterEnum(7, GetType(enuRatio))
        InitializeSystemMeasurements(4, New String() {"Ratio", "Length", "Confirmation Bars", "Fibonacci Level"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ' Fibonnaci pattern parameters
    Public mabParmIsEditable() As Boolean

    Private mnNumUserEditable As Integer                        ' Number of user editable parameters
    ''' <summary>
    ''' Values match mafParamValue(7): 0 lets all three ratios through, and 1 to 3 select a
    ''' single ratio.
    ''' </summary>
    Private Enum enuRatio
        All = 0
        ThirtyEight
        Fifty
        SixtyTwo
    End Enum

    ' Return the pattern description for the given pattern
    Default Public Overloads Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
            Try
                ' The description depends only on the key's fourth character.
                Return GetDescription(sKey)

            Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                ' Call the error handler and display a message/write to log. Always return the default result.
                ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
                ' LogError() will not affect the err structure's number as long as the

                LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Finally

            End Try
        End Get
    End Property
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            Return "Dummy Description"
        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally

        End Try
    End Function
    ' Return descriptors of patterns handled by CPatternFibonacci.
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            ' This class reports a single pattern code.
            Return {"All"}
        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally

        End Try
    End Function
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            ' Key and code are the same string here.
            Return sKey
        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally

        End Try
    End Function
    ' Return the number of parameters that are user editable.  Signal, PointAndFigure etc. patterns specify a string
    ' of parameters to be run and the user cannot change them and hence these parameters do not show up in the UI as
    ' user editable.
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
            Try
                Dim n As Integer                    ' Loop Counter
                Dim nCount As Integer               ' Hold the number of editable parms

                nCount = 0
                For n = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(n) Then
                        nCount += 1
                    End If
                Next n

                NumUserParms = nCount

            Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                ' Call the error handler and display a message/write to log. Always return the default result.
                ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
                ' LogError() will not affect the err structure's number as long as the

                LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Finally

            End Try
        End Get
    End Property
    ' Check passed parameters for validity.
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            ' All parameters but 7 must be positive; 7 may also be 0. From their use here: 0 to 2 are the minimum
            ' box counts for 38, 50 and 62 percent; 3 is the confirmation window in bars; 4 is
            ' the minimum bar span; 5 is the box size; 6 is the reversal; 7 is the ratio
            ' filter; 8 and 9 are the minimum and maximum pattern span in bars.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 And mafParamValue(2) > 0 And mafParamValue(3) > 0 And mafParamValue(4) > 0 _
           And mafParamValue(5) > 0 And mafParamValue(6) > 0 And mafParamValue(7) >= 0 And mafParamValue(8) > 0 And mafParamValue(9) > 0 Then
                Return True
            Else
                sErrorDescription = "Not all parameters are set!"
                Return False
            End If
        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally

        End Try
    End Function
    ' Find All Patterns Given Parameters
    ' atPrevResults - Pattern Results array.  We will pass this in from the calling routine so that we can preserve
    '           any prior results and add to them as we run this particular pattern.
    ' nStartRec - First Record To Search
    ' nEndRec - Last record to search
    Public Overrides Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal atPrevResults() As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As ZenveLor.CPatternBase.TypePatternResult()
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try

            Dim adPNF()() As Single                     ' Array of PointAndFigure data
            Dim anTBBreaks() As Integer                 ' Array holding TB breakout info
            Dim aoDummySignals() As ZenveLor.enuDirection ' Array holding resulting trade signals for this pattern set

            Dim anDummyStartRec() As Integer
            Dim atPatternData() As ZenveLor.CPatternBase.TypePatternData        ' Array holding pattern data
            Dim atPNFBoxes() As CPNFBox                 ' Array of pnf boxes
            Dim atPNFColumns() As CPNFColumn            ' Array of pnf columns  
            Dim atResults() As ZenveLor.CPatternBase.TypePatternResult         ' Array holding resulting pattern info

            Dim n As Integer                            ' Index pointer
            Dim h As Integer                            ' Hold "high" index into bards
            Dim l As Integer                            ' hold "low" index into bars
            Dim CR As Integer
            Dim CY As Integer
            Dim nFirstBox As Integer                    ' Index of the first box to examine
            Dim nPatterns As Integer                    ' Number of patterns found
            Dim nDir As enuSignalSign                   ' Holds the direction of the current signal
            Dim nColStart As Integer                    ' Holds the index of the start of the current column
            Dim nCurColNumBoxes As Integer              ' Number of boxes in the current column  

            ' Generate trade signals and PnF Data for the given box size
            Dim afvCalcParam() As Single = {1, mafParamValue(5), CInt(mafParamValue(6)), mnNumBarsToRun}                 ' Holds the parameters for the requested calculations. 

            ' STEP ONE
            ' Initialization...
            ' Create PnF data
            Dim oCalc As CCalculationsBase              ' Calculation Object used to get PointAndFigure Data

            nPatterns = 0

            ' Loop through the range of box sizes, looking for patterns for each box.
            For nFibPCT As Integer = 0 To 22
                ' PointAndFigure
                mafParamValue(5) = 0.1 * (nFibPCT + 1)
                ' Box sizes run 0.1, 0.2 ... 2.3 over the 23 passes. mafParamValue(5) is
                ' overwritten as well as afvCalcParam(1) because AddPattern reads it to
                ' compute the level. After the loop it holds the last size tried.
                afvCalcParam(1) = mafParamValue(5)

                '-----------------
                ' Make the call to calculate the required value
                oCalc = DirectCast(oDP, ZenveLor.COTDPBase).GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, ZenveLor.enuTerm.enuTermMedium, afvCalcParam)

                ' Fills the column and box arrays along with the CR and CY counts tested
                ' below.
                oCalc.PointAndFigureData(atPNFColumns, CR, atPNFBoxes, CY, adPNF)

                ' A box size with no columns or boxes is skipped, and the scan goes on with
                ' the next size.
                If CR = 0 And CY = 0 Then
                    Continue For
                End If

                If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                    Return Nothing
                End If

                'STEP NINE
                'Get the pointandfigure trade signals
                nFirstBox = PnFToBar(aoDummySignals, anDummyStartRec, anTBBreaks, atPNFColumns, atPNFBoxes, nStartRec, nEndRec)

                ' Loop through the array of pnf boxes, starting at the first valid, completed trendline
                ' and ending at the end of the array.
                For n = nFirstBox To atPNFBoxes.Length - 1
                    ' A column number below 1 ends the scan. It also keeps
                    ' atPNFColumns(nColumn - 1) in range further down.
                    If atPNFBoxes(n).nColumn < 1 Then
                        Exit For
                    End If

                    ' Populate nColStart, the variable that tells us where the current column starts 
                    nColStart = atPNFBoxes(n).nBoxColIndex

                    ' This second level of the If...Then is needed to make sure that Nan data doesn't screw up our results!
                    If n >= nColStart Then
                        ' SetGlobals: Set values of Public/Mod level variables
                        nDir = IIf(atPNFBoxes(n).nDirection = enuDirection.enuDirectionUp, enuSignalSign.enuLong, enuSignalSign.enuShort)     'Get the direction of the trendline
                        ' Reached only when n >= nColStart, so n - nColStart, which the ratio
                        ' tests use as an index, is never negative.
                        nCurColNumBoxes = atPNFColumns(atPNFBoxes(n).nColumn - 1).nNumBoxes     ' Number of Boxes in current column
                        h = atPNFBoxes(n).nPriceIndex   ' First price bar of the box

                        ' Only boxes whose bar lies within nStartRec to nEndRec are tested;
                        ' the start record l may still fall earlier.
                        If (h >= nStartRec And h <= nEndRec) Then      '
                            ' The bar of the box nCurColNumBoxes places before the start of
                            ' the current column, clamped to the first box. It is both the
                            ' pattern's start record and the level that confirmation must not
                            ' break.
                            l = atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex
                            ' The term passed to AddPattern names the ratio: Short for 38%,
                            ' Intermediate for 50%, Long for 62%. It becomes the S, M or L
                            ' letter of the pattern code. nColStart is the box's position
                            ' within its column, and nCurColNumBoxes is the count taken from
                            ' atPNFColumns(nColumn - 1).
                            If ThreeEights(atPNFBoxes, n, nColStart, nCurColNumBoxes) Then
                                ' anDummyStartRec(h) comes from PnFToBar and feeds only the
                                ' time code. The last argument is the same bar as l.
                                If AddPattern(atPatternData, atResults, nPatterns, oDP, l, h, enuTerm.enuTermShort, nDir, anDummyStartRec(h), _
                                   atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex) Then
                                    ' The count moves only when AddPattern keeps the pattern.
                                    nPatterns += 1
                                End If
                            Else
                                If FourEights(atPNFBoxes, n, nColStart, nCurColNumBoxes) Then
                                    If AddPattern(atPatternData, atResults, nPatterns, oDP, l, h, enuTerm.enuTermMedium, nDir, anDummyStartRec(h), _
                                        atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex) Then
                                        nPatterns += 1
                                    End If
                                Else
                                    If FiveEights(atPNFBoxes, n, nColStart, nCurColNumBoxes) Then
                                        If AddPattern(atPatternData, atResults, nPatterns, oDP, l, h, enuTerm.enuTermLong, nDir, anDummyStartRec(h), _
                                            atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex) Then
                                            nPatterns += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            Next

            ' Trims the arrays to the kept patterns and drops a trailing rejected slot. With
            ' none kept, the arrays become zero-length.
            ReDim Preserve atPatternData(nPatterns - 1)
            ReDim Preserve atResults(nPatterns - 1)

            If atResults Is Nothing Then
                Return Nothing
            End If

            ' The same bars can match at several box sizes; the combined results go through
            ' EliminateMultiplePatterns before they are returned.
            Return EliminateMultiplePatterns(atResults)
        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally


        End Try
    End Function

    '------------------------------------------------------------------------------
    ' Find All applicable target patterns without regardto prior or recent results
    ' This version adheres to the original 1.1.  It simply returns multiple nEndRecs with the same nStartRec
    ' and returns it as one result in the list rather than spreading it around in multiple results
    ' This version is used exclusively for plotting pattern data.
    '------------------------------------------------------------------------------
    Public Overrides Function FindAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As ZenveLor.CPatternBase.TypePatternData()
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            Dim adPNF()() As Single                     ' Array of PointAndFigure data
            Dim anTBBreaks() As Integer                 ' Array holding TB breakout info
            Dim aoDummySignals() As ZenveLor.enuDirection ' Array holding resulting trade signals for this pattern set

            Dim anDummyStartRec() As Integer
            Dim atPatternData() As ZenveLor.CPatternBase.TypePatternData        ' Array holding pattern data
            Dim atPNFBoxes() As CPNFBox                 ' Array of pnf boxes
            Dim atPNFColumns() As CPNFColumn            ' Array of pnf columns  

            Dim n As Integer                            ' Index pointer
            Dim h As Integer                            ' Hold "high" index into bards
            Dim l As Integer                            ' hold "low" index into bars
            Dim CR As Integer
            Dim CY As Integer
            Dim nFirstBox As Integer                    ' Index of the first box to examine
            Dim nPatterns As Integer                    ' Number of patterns found
            Dim nDir As enuSignalSign                   ' Holds the direction of the current signal
            Dim nColStart As Integer                    ' Holds the index of the start of the current column
            Dim nCurColNumBoxes As Integer              ' Number of boxes in the current column  

            ' Generate trade signals and PnF Data for the given box size
            Dim afvCalcParam() As Single = {1, mafParamValue(5), CInt(mafParamValue(6)), mnNumBarsToRun}                 ' Holds the parameters for the requested calculations. 

            ' STEP ONE
            ' Initialization...
            ' Create PnF data
            Dim oCalc As CCalculationsBase              ' Calculation Object used to get PointAndFigure Data

            nPatterns = 0

            ' Loop through the range of box sizes, looking for patterns for each box.
            For nFibPCT As Integer = 0 To 22
                ' PointAndFigure
                mafParamValue(5) = 0.1 * (nFibPCT + 1)
                afvCalcParam(1) = mafParamValue(5)

                ' Make the call to calculate the required value
                oCalc = DirectCast(oDP, ZenveLor.COTDPBase).GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, ZenveLor.enuTerm.enuTermMedium, afvCalcParam)

                oCalc.PointAndFigureData(atPNFColumns, CR, atPNFBoxes, CY, adPNF)

                ' A box size with no columns or boxes is skipped, and the scan goes on with
                ' the next size.
                If CR = 0 And CY = 0 Then
                    Continue For
                End If

                If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                    Return Nothing
                End If

                'Get the pointandfigure trade signals
                nFirstBox = PnFToBar(aoDummySignals, anDummyStartRec, anTBBreaks, atPNFColumns, atPNFBoxes, 0, oDP.NumRec - 1)

                ' Loop through the array of pnf boxes, starting at the first valid, completed trendline
                ' and ending at the end of the array.
                For n = nFirstBox To atPNFBoxes.Length - 1
                    ' Stops at the first box whose confirmation window of mafParamValue(3)
                    ' bars would run past the last record.
                    If atPNFBoxes(n).nPriceIndex + CInt(mafParamValue(3)) > oDP.NumRec - 1 Then
                        Exit For
                    ElseIf atPNFBoxes(n).nColumn < 1 Then
                        Exit For
                    End If

                    ' Populate nColStart, the variable that tells us where the current column starts 
                    nColStart = atPNFBoxes(n).nBoxColIndex

                    ' This second level of the If...Then is needed to make sure that Nan data doesn't screw up our results!
                    If n >= nColStart Then

                        ' SetGlobals: Set values of Public/Mod level variables
                        nDir = IIf(atPNFBoxes(n).nDirection = enuDirection.enuDirectionUp, enuSignalSign.enuLong, enuSignalSign.enuShort)     'Get the direction of the trendline
                        ' Reached only when n >= nColStart, so n - nColStart stays a valid
                        ' index for the ratio tests.
                        nCurColNumBoxes = atPNFColumns(atPNFBoxes(n).nColumn - 1).nNumBoxes     ' Number of Boxes in current column
                        h = atPNFBoxes(n).nPriceIndex   ' First price bar of the box
                        l = atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex

                        If ThreeEights(atPNFBoxes, n, nColStart, nCurColNumBoxes) Then
                            ' Nothing is passed for the results, so AddPattern builds result
                            ' entries in a temporary that is discarded and only atPatternData
                            ' comes back. Here nColStart fills the time code's box count.
                            If AddPattern(atPatternData, Nothing, nPatterns, oDP, l, h, enuTerm.enuTermShort, nDir, nColStart, _
                               atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex) Then
                                nPatterns += 1
                            End If
                        ElseIf FourEights(atPNFBoxes, n, nColStart, nCurColNumBoxes) Then
                            If AddPattern(atPatternData, Nothing, nPatterns, oDP, l, h, enuTerm.enuTermMedium, nDir, nColStart, _
                                atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex) Then
                                nPatterns += 1
                            End If
                        ElseIf FiveEights(atPNFBoxes, n, nColStart, nCurColNumBoxes) Then
                            If AddPattern(atPatternData, Nothing, nPatterns, oDP, l, h, enuTerm.enuTermLong, nDir, nColStart, _
                                atPNFBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex) Then
                                nPatterns += 1
                            End If
                        End If
                    End If
                Next

            Next

            ' With no patterns this yields a zero-length array, which PlotAllPatterns tests
            ' for.
            ReDim Preserve atPatternData(nPatterns - 1)

            Return atPatternData
        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally


        End Try
    End Function
    ' Plot ALL of this type' of pattern for the given chart.  
    Public Overrides Sub PlotAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            Dim adPNF()() As Single                     ' Array of PointAndFigure data
            Dim afvCalcParam() As Single                ' Holds the parameters for the requested calculations. 
            Dim nDir As Integer
            Dim anTBBreaks() As Integer                 ' Array holding TB breakout info
            Dim aoDummySignals() As ZenveLor.enuDirection ' Array holding resulting trade signals for this pattern set
            Dim anDummyStartRec() As Integer
            Dim atPNFBoxes() As CPNFBox                 ' Array of pnf boxes
            Dim atPNFColumns() As CPNFColumn            ' Array of pnf columns  
            Dim atPatternData() As ZenveLor.CPatternBase.TypePatternData        ' Array holding pattern data from this pattern set
            Dim dBot As Single                          ' Bottom value of filled rectangles
            ' Generate trade signals and PnF Data for the given box size
            Dim dTop As Single
            Dim h As Integer

            Dim CR As Integer
            Dim CY As Integer                           ' Record loop counter

            Dim l As Integer
            Dim oCalc As CCalculationsBase

            ' The same four calculation parameters as the scan loops use; element 0 selects
            ' the point-and-figure calculation.
            ReDim afvCalcParam(3)
            afvCalcParam(0) = 1
            afvCalcParam(1) = mafParamValue(5)
            afvCalcParam(2) = CInt(mafParamValue(6))
            afvCalcParam(3) = mnNumBarsToRun

            ' The box size comes from mafParamValue(5) as the last scan left it;
            ' FindAllPatterns below overwrites it again.
            oCalc = DirectCast(oDP, ZenveLor.COTDPBase).GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, ZenveLor.enuTerm.enuTermMedium, afvCalcParam)
            oCalc.PointAndFigureData(atPNFColumns, CR, atPNFBoxes, CY, adPNF)

            If CR = 0 And CY = 0 Then
                Exit Sub
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            ' STEP SEVEN
            'Get all of the patterns in an array of CPatternDefault objects
            atPatternData = FindAllPatterns(oDP, oIndicatorLib)     'This is the array of all patterns that currently exist in the database

            ' No patterns means nothing to draw.
            If atPatternData Is Nothing OrElse atPatternData.Length = 0 Then
                Exit Sub
            End If

            'Get the pointandfigure trade signals
            PnFToBar(aoDummySignals, anDummyStartRec, anTBBreaks, atPNFColumns, atPNFBoxes, 0, oDP.NumRec - 1)


            'OK, now for STEP EIGHT
            'Rerun the patterns.
            atPatternData = FindAllPatterns(oDP, oIndicatorLib)

            If atPatternData Is Nothing OrElse atPatternData.Length = 0 Then

                Exit Sub
            End If

            For n As Integer = 0 To UBound(atPatternData)

                ' Color index 1 for long patterns, 0 for short.
                nDir = IIf(atPatternData(n).nDirection = ZenveLor.CPatternBase.enuSignalSign.enuLong, 1, 0)
                ' The rectangle spans the bar before the end record and the end record itself.
                GetExtremes(oDP, atPatternData(n).nEndRec - 1, atPatternData(n).nEndRec, dBot, dTop, l, h)
                oPlot.PlotPriceEngulfRect(atPatternData(n).nEndRec - 1, atPatternData(n).nEndRec, dTop, dBot, manLineColor(nDir), manLineStyle(0), manLineWidth(0))
            Next

        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally


        End Try
    End Sub
    ' Plot a SPECIFIC pattern with the given key
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal tResult As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            Dim adPNF()() As Single                     ' Array of PointAndFigure data
            Dim afvCalcParam() As Single                ' Holds the parameters for the requested calculations. 
            Dim nDir As Integer
            Dim anTBBreaks() As Integer                 ' Array holding TB breakout info
            Dim aoDummySignals() As ZenveLor.enuDirection ' Array holding resulting trade signals for this pattern set
            Dim anDummyStartRec() As Integer
            Dim atPNFBoxes() As CPNFBox                 ' Array of pnf boxes
            Dim atPNFColumns() As CPNFColumn            ' Array of pnf columns  
            Dim bNewSyntax As Boolean                   ' Flag - true if the pattern has been converted to new syntax
            Dim dBot As Single                          ' Bottom value of filled rectangles
            ' Generate trade signals and PnF Data for the given box size
            Dim dTop As Single
            Dim n As Integer

            Dim nConfBars As Integer
            Dim CR As Integer
            Dim CY As Integer                           ' Record loop counter

            Dim l As Integer
            Dim oCalc As CCalculationsBase

            ' Initialization; size a dummy afvCalcParam array to hold the required calc. 
            ReDim afvCalcParam(3)
            afvCalcParam(0) = 1     ' required calc is always "PointAndFigure"
            afvCalcParam(1) = mafParamValue(5)          ' Set the box size
            afvCalcParam(2) = CInt(mafParamValue(6))    ' Set the reversal amount
            afvCalcParam(3) = mnNumBarsToRun            ' Set the ValuesToProcess parameter to the number of bars to run 

            ' STEP ONE
            bNewSyntax = (Mid(tResult.sPatternKey, 7, 1) <> "-")
            ' Recovers the box size from the key. The level is one digit at position 6, or two
            ' digits when position 7 is not "-". Level 12 gives 12 * 0.1 + 0.1 = 1.3, the
            ' inverse of the nFibLevel formula in AddPattern.
            mafParamValue(5) = CInt(Mid(tResult.sPatternKey, 6, IIf(bNewSyntax, 2, 1))) * 0.1 + 0.1
            afvCalcParam(1) = mafParamValue(5)

            ' STEP TWO
            'Get the PointAndFigure data.  The equivalent of the first line of the PNFTREND subroutine.
            oCalc = DirectCast(oDP, ZenveLor.COTDPBase).GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, ZenveLor.enuTerm.enuTermMedium, afvCalcParam)
            oCalc.PointAndFigureData(atPNFColumns, CR, atPNFBoxes, CY, adPNF)

            If CR = 0 And CY = 0 Then
                Exit Sub
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If

            PnFToBar(aoDummySignals, anDummyStartRec, anTBBreaks, atPNFColumns, atPNFBoxes, nStartRec, nEndRec)

            nDir = IIf(tResult.nDirection = ZenveLor.CPatternBase.enuSignalSign.enuLong, 1, 0)
            ' n only receives an index from GetExtremes and is not used afterward.
            GetExtremes(oDP, nEndRec - 1, nEndRec, dBot, dTop, l, n)
            oPlot.PlotPriceEngulfRect(nEndRec - 1, nEndRec, dTop, dBot, manLineColor(nDir), manLineStyle(0), manLineWidth(0))

            ' Get the number of boxes at which confirmation occured
            nConfBars = CInt(Mid(tResult.sPatternKey, IIf(bNewSyntax, 9, 8), 1))

            ' Plot the resulting levels
            PlotLevels(oPlot, atPNFBoxes, atPNFColumns, oDP, nEndRec, nConfBars, nDir)

        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally


        End Try
    End Sub
    Private Function AddPattern(ByRef atPatternData() As ZenveLor.CPatternBase.TypePatternData, ByRef atResults() As ZenveLor.CPatternBase.TypePatternResult, _
   ByVal nNumPatterns As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal nStartRec As Integer, ByVal nBrokeRec As Integer, ByVal nTerm As ZenveLor.enuTerm, ByVal nDirection As ZenveLor.CPatternBase.enuSignalSign, _
   ByVal nNumBoxes As Integer, ByVal nFirstLevelIndex As Integer) As Boolean
        ' Grows both arrays to nNumPatterns + 1 entries and fills that slot even when the
        ' pattern is rejected. Callers advance the count only on True, so the next call
        ' overwrites a rejected slot, and the caller's final ReDim Preserve trims a trailing
        ' one.
        ReDim Preserve atPatternData(nNumPatterns)
        ReDim Preserve atResults(nNumPatterns)
        ' Measurements 0 to 3 are written below, so NumMeasurements must be at least 4.
        ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements - 1)

        Dim bFoundConf As Boolean                   ' Holds confirmation info for the current pattern  
        Dim nConfBars As Integer                    ' Hold the number of bars at which a pattern is confirmed
        Dim nFibLevel As Integer                    ' Hold the key value of the current target

        atPatternData(nNumPatterns).nStartRec = nStartRec
        atPatternData(nNumPatterns).dStartDate = oDP.Date(atPatternData(nNumPatterns).nStartRec)
        atPatternData(nNumPatterns).nDirection = nDirection
        atPatternData(nNumPatterns).sPatternCode = "F"

        Select Case nTerm
            Case enuTerm.enuTermShort
                atPatternData(nNumPatterns).sPatternCode &= "S"
                ' Measurement 0 codes the ratio as 0, 1 or 2 for 38, 50 or 62 percent.
                ' CalculateSystemMeasurements uses 1, 2 and 3 for the same letters.
                atResults(nNumPatterns).afMeasurements(0) = 0

            Case enuTerm.enuTermMedium
                atPatternData(nNumPatterns).sPatternCode &= "M"
                atResults(nNumPatterns).afMeasurements(0) = 1
            Case enuTerm.enuTermLong
                atPatternData(nNumPatterns).sPatternCode &= "L"
                atResults(nNumPatterns).afMeasurements(0) = 2
        End Select

        ' STEP FOUR
        'Confirmation - tell the system that the pattern is confirmed
        Select Case nDirection
            Case enuSignalSign.enuLong
                If ConfirmLong(nBrokeRec, oDP, nConfBars, nFirstLevelIndex) Then
                    bFoundConf = True
                    atPatternData(nNumPatterns).nEndRec = nBrokeRec + nConfBars
                End If
            Case enuSignalSign.enuShort
                If ConfirmShort(nBrokeRec, oDP, nConfBars, nFirstLevelIndex) Then
                    bFoundConf = True
                    atPatternData(nNumPatterns).nEndRec = nBrokeRec + nConfBars
                End If
        End Select


        ' Span in bars from start to confirmation. It sets the stored term: 16 bars or fewer
        ' is Short, 33 or more is Long, and 17 to 32 is Intermediate, so 20 bars is
        ' Intermediate. This is independent of the ratio letter already in sPatternCode.
        Dim CR As Integer = atPatternData(nNumPatterns).nEndRec - atPatternData(nNumPatterns).nStartRec
        Select Case CR
            Case Is <= 16
                atPatternData(nNumPatterns).nTerm = ZenveLor.enuTerm.enuTermShort
            Case Is >= 33
                atPatternData(nNumPatterns).nTerm = ZenveLor.enuTerm.enuTermLong
            Case Else
                atPatternData(nNumPatterns).nTerm = ZenveLor.enuTerm.enuTermMedium
        End Select

        ' Min and Max lengths
        If CR > CInt(mafParamValue(9)) Or CR < CInt(mafParamValue(8)) Then
            bFoundConf = False
        End If

        atPatternData(nNumPatterns).dEndDate = oDP.Date(atPatternData(nNumPatterns).nEndRec)
        ' Inverse of the box-size loop: box size 0.1 * (k + 1) gives level k, so 1.3 gives
        ' (1.3 - 0.1) * 10 = 12. CInt rounds, which absorbs the Single rounding error in the
        ' product. This needs mafParamValue(5) to hold the box size of the current scan.
        nFibLevel = CInt((mafParamValue(5) - 0.1) * 10)
        atPatternData(nNumPatterns).sSlopeCode = CStr(nFibLevel)
        ' nConfBars is followed by the box count capped at 9, so the box count adds a single
        ' digit.
        atPatternData(nNumPatterns).sTimeCode = CStr(nConfBars) & CStr(Min(nNumBoxes, 9))
        atPatternData(nNumPatterns).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed
        atResults(nNumPatterns).afMeasurements(1) = CR                           'atPatternData(nNumPatterns).nEndRec - atPatternData(nNumPatterns).nStartRec
        atResults(nNumPatterns).afMeasurements(2) = nConfBars
        atResults(nNumPatterns).afMeasurements(3) = nFibLevel

        ' A pattern is only valid if all the following criteria are met:
        '   The pattern is confirmed
        '   The pattern does not duplicate another pattern of the same name with the same start and end points
        If bFoundConf AndAlso Not CheckForTypeDataDuplicates(atPatternData, atPatternData(nNumPatterns).nStartRec, atPatternData(nNumPatterns).nEndRec, CType(-1, ZenveLor.enuTerm), Nothing, Nothing, Nothing) Then
            bFoundConf = False
        End If

        ' A pattern is still valid, add it to the arrays and load all required parameters
        If bFoundConf Then
            ' Add the new pattern to the array, set the name and description in the typepatternresult array entry
            Dim sKey As String = AddResult(atPatternData, nNumPatterns, atResults, False)
            ' GetDescription reads the fourth character of the key returned by AddResult.
            atResults(nNumPatterns).sDescription = GetDescription(sKey)
            atResults(nNumPatterns).sPatternName = msName
        End If

        Return bFoundConf

    End Function
    Private Sub PlotLevels(ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal atBoxes() As CPNFBox, ByVal atColumns() As CPNFColumn, ByVal oDP As ZenveLor.CNSDPBase, ByVal nBrokeRec As Integer, ByVal nConfBars As Integer, ByVal nColor As Integer)
        Dim dHigh As Single
        Dim dLow As Single
        Dim nColStart As Integer                     ' Index to start of selected column
        Dim nCurColNumBoxes As Integer               ' Number of boxes in the current column
        Dim nFibColStart As Integer                  ' Index to start of the fib column
        Dim nFibColEnd As Integer                    ' Index to end of the fib column
        Dim n As Integer
        Dim nDirection As enuDirection

        ' Loop through the array of pnf boxes, starting at the first valid, completed trendline
        ' and ending at the end of the array.
        For n = 1 To atBoxes.Length - 1
            ' Boxes past the last record end the search, and boxes before nBrokeRec -
            ' nConfBars are passed over. When called with a pattern's end record and its
            ' confirmation bars, this lands on the first box at or after the breakout bar,
            ' because AddPattern sets nEndRec = nBrokeRec + nConfBars.
            If atBoxes(n).nPriceIndex > oDP.NumRec - 1 Then
                Exit For
            ElseIf atBoxes(n).nPriceIndex < nBrokeRec - nConfBars Then
            Else
                nCurColNumBoxes = atColumns(atBoxes(n).nColumn - 1).nNumBoxes     ' Number of Boxes in current column
                nColStart = atBoxes(n).nBoxColIndex
                ' n - nColStart is the first box of the current column. For a long column
                ' dHigh is that bar's high and dLow the low at nFibColEnd; for a short column
                ' they are that bar's low and the high at nFibColEnd.
                nFibColStart = atBoxes(n - nColStart).nPriceIndex
                nFibColEnd = atBoxes(Max(n - nCurColNumBoxes - nColStart, 0)).nPriceIndex
                nDirection = atBoxes(n).nDirection
                dHigh = IIf(nDirection = enuDirection.enuDirectionUp, oDP.High(nFibColStart), oDP.Low(nFibColStart))
                dLow = IIf(nDirection = enuDirection.enuDirectionUp, oDP.Low(nFibColEnd), oDP.High(nFibColEnd))
                ' Draws a vertical line at nBrokeRec between the two levels, then a horizontal
                ' line from each anchor bar to nBrokeRec.
                oPlot.PlotPriceLine(nBrokeRec, dHigh, nBrokeRec, dLow, manLineColor(nColor), manLineStyle(0), manLineWidth(0))
                'Plot the rest of the lines for the pattern

                oPlot.PlotPriceLine(nFibColStart, dHigh, nBrokeRec, dHigh, manLineColor(nColor), manLineStyle(0), manLineWidth(0))
                oPlot.PlotPriceLine(nFibColEnd, dLow, nBrokeRec, dLow, manLineColor(nColor), manLineStyle(0), manLineWidth(0))
                ' Only the first qualifying box is drawn.
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Mirror of ConfirmLong: it fails on a high above the high at nFirstLevelIndex and
    ''' succeeds on the first close below the close at nRec.
    ''' </summary>
    Private Function ConfirmShort(ByVal nRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByRef nConfBars As Integer, ByVal nFirstLevelIndex As Integer) As Boolean
        For n As Integer = nRec + 1 To Min(nRec + CInt(mafParamValue(3)), oDP.NumRec - 1)
            If oDP.High(n) > oDP.High(nFirstLevelIndex) Then
                Return False
            ElseIf oDP.Close(n) < oDP.Close(nRec) Then
                nConfBars = n - nRec
                Return True
            End If
        Next
    End Function
    ''' <summary>
    ''' Scans at most mafParamValue(3) bars after nRec, stopping at the last record. It fails as
    ''' soon as a bar's low goes below the low at nFirstLevelIndex, and succeeds at the first
    ''' close above the close at nRec. The low test comes first, so a bar that does both fails.
    ''' Example: nRec 100 with the first higher close at 103 gives nConfBars 3. If the window
    ''' ends with neither, or nRec is the last record, the function falls through to False and
    ''' nConfBars is left unchanged.
    ''' </summary>
    Private Function ConfirmLong(ByVal nRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByRef nConfBars As Integer, ByVal nFirstLevelIndex As Integer) As Boolean
        For n As Integer = nRec + 1 To Min(nRec + CInt(mafParamValue(3)), oDP.NumRec - 1)
            If oDP.Low(n) < oDP.Low(nFirstLevelIndex) Then
                Return False
            ElseIf oDP.Close(n) > oDP.Close(nRec) Then
                nConfBars = n - nRec
                Return True
            End If
        Next
    End Function
    Private Function ThreeEights(ByVal atPNFBoxes() As CPNFBox, ByVal n As Integer, ByVal nCurBox As Integer, ByVal nPrevBox As Integer) As Boolean
        ' Exact integer ratio test: nCurBox / nPrevBox must equal 3/8 (0.375). For example, 3
        ' boxes against 8 or 6 against 16 match, but 4 against 10 does not. nCurBox must also
        ' reach mafParamValue(0). The box at n must lie at least mafParamValue(4) bars after
        ' the box nCurBox places before it. mafParamValue(7) must be 0 or ThirtyEight.
        Return 3 * nPrevBox = 8 * nCurBox And nCurBox >= mafParamValue(0) And atPNFBoxes(n).nPriceIndex - atPNFBoxes(n - nCurBox).nPriceIndex >= mafParamValue(4) _
        And (CInt(mafParamValue(7)) = 0 Or CInt(mafParamValue(7)) = enuRatio.ThirtyEight)
    End Function

    Private Function FourEights(ByVal atPNFBoxes() As CPNFBox, ByVal n As Integer, ByVal nCurBox As Integer, ByVal nPrevBox As Integer) As Boolean
        ' nCurBox / nPrevBox must be exactly 1/2, for example 4 boxes against 8. The minimum
        ' box count is mafParamValue(1). The span and ratio filter rules are the same as in
        ' ThreeEights.
        Return nPrevBox = 2 * nCurBox And nCurBox >= mafParamValue(1) And atPNFBoxes(n).nPriceIndex - atPNFBoxes(n - nCurBox).nPriceIndex >= mafParamValue(4) _
        And (CInt(mafParamValue(7)) = 0 Or CInt(mafParamValue(7)) = enuRatio.Fifty)
    End Function

    Private Function FiveEights(ByVal atPNFBoxes() As CPNFBox, ByVal n As Integer, ByVal nCurBox As Integer, ByVal nPrevBox As Integer) As Boolean
        ' nCurBox / nPrevBox must be exactly 5/8 (0.625), for example 5 against 8 or 10
        ' against 16. The minimum box count is mafParamValue(2).
        Return 5 * nPrevBox = 8 * nCurBox And nCurBox >= mafParamValue(2) And atPNFBoxes(n).nPriceIndex - atPNFBoxes(n - nCurBox).nPriceIndex >= mafParamValue(4) _
        And (CInt(mafParamValue(7)) = 0 Or CInt(mafParamValue(7)) = enuRatio.SixtyTwo)
    End Function

    Private Function GetDescription(ByVal sKey As String) As String
        ' S, M and L are the letters AddPattern appends to sPatternCode; any other key gets
        ' the fallback text.
        Select Case Mid(sKey, 4, 1)
            Case "S"
                Return "38 % Retracement"
            Case "M"
                Return "50 % Retracement"
            Case "L"
                Return "62 % Retracement"
            Case Else
                Return "Unknown pattern!"
        End Select
    End Function
    ' Return the "editable" status of the given parameter. Return false if the index is invalid.
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
            Try

                ' An out-of-range index returns False instead of throwing.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    Return False
                Else
                    Return mabParmIsEditable(nIndex)
                End If

            Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                ' Call the error handler and display a message/write to log. Always return the default result.
                ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
                ' LogError() will not affect the err structure's number as long as the

                LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Finally

            End Try
        End Get
    End Property
    ' Calculate required Pattern Measurements
    '   nIndex = 0 Return nRatio - Ratio Code
    '   nIndex = 1 Return CR - Columns Rotated
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sStackTrace As String = String.Empty        ' Holds the function's name for error handling.
        Try
            Dim afValue() As Single             ' Holds individual system measurement values
            Dim atResults() As ZenveLor.CPatternBase.TypePatternResult          ' Array of pattern result for the given pattern
            Dim n As Integer                    ' Loop counter
            Dim nResultCount As Integer         ' Number of entries in the results array

            ' Initialization
            atResults = Nothing

            ' STEP ONE
            ' Run the patterns
            atResults = FindPatterns(oDP, oIndicators, atResults, nStartRec, nEndRec)
            ' One slot per record up to nEndRec.
            ReDim afValue(nEndRec)

            If atResults Is Nothing Then
                Return Nothing
            End If

            ' STEP TWO
            For n = 0 To UBound(atResults)
                ' Result dates are mapped back to record indexes.
                nEndRec = oDP.FindRecordByDate(atResults(n).dEndDate)
                Select Case nIndex
                    Case 0              ' RATIO CODE
                        ' Ratio code 1, 2 or 3 for S, M or L.
                        Select Case Mid(atResults(n).sPatternKey, 4, 1)
                            Case "S"
                                afValue(nResultCount) = 1
                            Case "M"
                                afValue(nResultCount) = 2
                            Case "L"
                                afValue(nResultCount) = 3
                        End Select
                    ' The value is the span in bars between the start and end dates.
                    Case 1              'Number of Columns rotated
                        nStartRec = oDP.FindRecordByDate(atResults(n).dStartDate)
                        afValue(nResultCount) = nEndRec - nStartRec
                End Select
                nResultCount += 1
            Next

            Return afValue

        Catch oExc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' Call the error handler and display a message/write to log. Always return the default result.
            ' NOTE: We want to preserve the original error number so the calling routine can evaluate it.  The call to
            ' LogError() will not affect the err structure's number as long as the

            LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        Finally

        End Try
    End Function
End Class
