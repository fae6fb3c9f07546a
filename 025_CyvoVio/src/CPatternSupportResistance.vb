' Finds horizontal support and resistance lines at price pivots, reports them when price reverses
' off a line or closes through it, and draws them. RunPatterns copies the parameters into member
' fields, builds trendline data with a 14-bar average true range, and scans each selected pivot
' term in turn. For each bar, FindNewLines opens forming lines from pivots near the current price,
' and ProcessLine decides whether each open line reverses, breaks, expires or stays open.
' DumpPattern stores each result with its state packed into a CBlob bit string, and the plotting
' methods decode that blob to draw the line. DrawPatternLines reads mbDrawATRBand, so that field
' must be set before it is called.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsThree110.modCommonPattern
Imports VTPatternsThree110.modPatternUtils
Imports VTPatternsThree110.modIndHelper

''' <summary>
''' Pattern detector built on CPatternBase; the display, parameter and measurement arrays set up in
''' the constructor are indexed by the constants and enums declared below.
''' </summary>
Public Class CPatternSupportResistance
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Support and Resistance", "SAR", "Horizontal support and resistance lines through price pivots, found while price trades near them and formed when price breaks out through one.")
        InitializeDisplaySettings(4, New String() {"Bearish Breakout", "Bullish Breakout", "Forming Line", "ATR Band"})
        ' Parameter defaults, in enuPARMS order: all pivot terms, stop at break or bounce,
        ' correlation 0.9, lengths 10 and 250 bars, high-low check over 5 bars, one-pivot breaks
        ' allowed, ATR band off and ATR multiplier 1. Booleans are stored as singles, and any
        ' nonzero value is read as True.
        InitializeParameters(10, New String() {"Pivot Terms", "Find Reversals", "Correlation Coefficient", "Minimum Length", "Maximum Length", "High-Low Over Periods", "Allow One Pivot Break", "Draw ATR Band", "ATR Multiplier", "Patterns"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeEnum}, _
                             New Single() {CTrendline.enuPivotTerms.nAll, CTrendline.enuExtendStop.StopAtBreakOrBounce, 0.9, 10, 250, 5, 1, 0, 1, modCommonPattern.enuPatterns.enuPatternsFormedAndFormingOnly})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True, True}
        ' Indices 0, 1 and 9 are the three enum-typed parameters: pivot term, find reversals and
        ' patterns.
        InitializeParameterEnum(0, GetType(CTrendline.enuPivotTerms))
        InitializeParameterEnum(1, GetType(CTrendline.enuExtendStop))
        InitializeParameterEnum(9, GetType(modCommonPattern.enuPatterns))
        ' Measurement names are in enuMEAS order, because DumpPattern writes its measurement array
        ' by those enum indices.
        InitializeSystemMeasurements(4, New String() {"Pivot Term", "Break Type", "Number of Pivots", "Length"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' Indices into the per-display colour, style and width arrays, following the name order given
    ''' to InitializeDisplaySettings; indices 0 and 1 are the breakout colours used for formed
    ''' patterns.
    ''' </summary>
    Private Const nFORMINGLINE As Integer = 2
    Private Const nATRBAND As Integer = 3

    ''' <summary>
    ''' Cache kept per data series by CutoffLevel: the pivot the scan started from, the last bar
    ''' already scanned, and the most extreme value seen since that pivot.
    ''' </summary>
    Private Structure structCutoff
        Dim nPivot As Integer
        Dim nLastBar As Integer
        Dim fCutoff As Single
    End Structure


    ''' <summary>
    ''' The order must match the names passed to InitializeParameters, because each member is used
    ''' as an index into mafParamValue.
    ''' </summary>
    Public Enum enuPARMS
        enuParmPivotTerm = 0
        enuParmFindReversals
        enuParmCorrelationCoeff
        enuParmMinLength
        enuParmMaxLength
        enuParmHLOverNPeriods
        enuParmAllowOnePivotBreak
        enuParmDrawATRBand
        enuParmATRMultiplier
        enuParmPatterns
        enuNumParameters
    End Enum

    ''' <summary>
    ''' Index 1 (Break_Type) holds -1 for a reversal and +1 for a break; a forming line leaves it at
    ''' 0.
    ''' </summary>
    Public Enum enuMEAS
        Pivot_Term = 0
        Break_Type
        Num_Pivots
        Length
        enuNumMeasurements
    End Enum

    Public Enum enuPatterns
        enuPatternsFormedOnly = -1
        enuPatternsReturnAll = 0
        enuPatternsFormedAndFormingOnly = 1
    End Enum

    ''' <summary>
    ''' These fields are refreshed from the parameters at the start of RunPatterns, and are then
    ''' read by the scanning helpers and by DrawPatternLines.
    ''' </summary>
    Private mnPivotTerm As CTrendline.enuPivotTerms
    Private mfATRMultiplier As Single
    ''' <summary>
    ''' Computed as 10 * (1 - r^2) from the correlation coefficient r; with the default r of 0.9 it
    ''' is 10 * 0.19 = 1.9, so a line stays visible while price is within 1.9 scaled ATRs of it.
    ''' </summary>
    Private mfVisibilityMultiplier As Single
    Private mfCorrelationCoeff As Single
    Private mnMaxLength As Integer
    Private mnMinLength As Integer
    Private mbAllowOnePivotBreak As Boolean
    Private mbDrawATRBand As Boolean
    Private mnFindReversals As CTrendline.enuExtendStop
    ''' <summary>
    ''' Filter passed to AddNewPattern, which decides whether formed, forming or all results are
    ''' kept.
    ''' </summary>
    Private nPatternsToReturn As modCommonPattern.enuPatterns
    'private member to implement class properties, user interface configuration
    Public mabParmIsEditable() As Boolean
    Private mnNumUserEditable As Integer

    Public Overrides ReadOnly Property UsesPriorResults() As Boolean
        Get
            Dim sDebugInfo As String = String.Empty
            Try
                ' True lets the host pass earlier results into FindPatterns, which RebuildPatterns
                ' turns back into open and finished lines before the scan resumes.
                UsesPriorResults = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sDebugInfo As String = String.Empty
            Try
                Dim nNum As Integer
                Dim nIndex As Integer
                ' Counts the True entries; with all ten flags set this returns 10.
                For nIndex = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(nIndex) Then nNum += 1
                Next
                NumUserParms = nNum
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Get
    End Property

    Default Public Overrides ReadOnly Property SubPatternVisible(ByVal sCode As String) As Boolean
        Get
            Dim sDebugInfo As String = String.Empty
            Try
                ' Hides expired and forming sub-patterns in any letter case; for example
                ' "forming3" gives False and "SB2" gives True.
                SubPatternVisible = Not (sCode.ToUpper.StartsWith("EXP") Or sCode.ToUpper.StartsWith("FORMING"))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sDebugInfo As String = String.Empty
            Try
                ' An index outside the flag array reports the parameter as not editable instead of
                ' raising an error.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                    Exit Property
                End If
                ParameterEditable = mabParmIsEditable(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sDebugInfo As String = String.Empty
        Try

            ' build PRRlist of pattern series
            Dim atPRS() As TypePatternResult
            Dim nIndex As Integer
            Dim slPatternData As New SortedList
            Dim slForming1 As New SortedList
            ' Series of four or fewer records return Nothing without scanning.
            If oDP.NumRec <= 4 Then
                FindPatterns = Nothing
                Exit Function
            End If

            ' Earlier results are passed in here, so the scan can continue from the lines they
            ' describe instead of starting again.
            RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, slPatternData, slForming1)

            ' GetResults turns the keyed pattern list into the result array the host expects.
            atPRS = GetResults(slPatternData)

            'flag results as CPRM3 type patterns
            If Not (atPRS Is Nothing) Then
                For nIndex = 0 To atPRS.Length - 1
                    ' Every returned result carries this detector's CPRM3 flag.
                    atPRS(nIndex).bCPRM3 = CPRM3
                Next
            End If

            '// return resultant array
            FindPatterns = atPRS
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Unlike FindPatterns, this always scans every record with no prior results and returns the
    ''' full pattern data through GetData.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sDebugInfo As String = String.Empty
        Try

            Dim slPatternData As New SortedList
            Dim slForming1 As New SortedList
            If oDP.NumRec <= 4 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            ' Nothing is passed for both the plot and the prior results, so RebuildPatterns
            ' returns False and the scan starts from empty lists.
            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, Nothing, Nothing, slPatternData, slForming1)

            Return GetData(slPatternData)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Function


    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sDebugInfo As String = String.Empty
        Try
            Dim kvp As DictionaryEntry
            Dim oBlob As CBlob
            Dim ahData(1)() As Single
            Dim slFormingPatterns, slPatternData As SortedList
            slFormingPatterns = New SortedList
            slPatternData = New SortedList

            Dim oML As CMultiLines
            oML = New CMultiLines

            ' The list named slFormingPatterns is passed in the results position, so it receives
            ' every stored pattern, including the lines dumped as forming at the end of each term
            ' scan; the loop below draws all of them.
            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, oPlot, Nothing, slFormingPatterns, slPatternData)

            Dim tPattern As modCommonPattern.structPatterns

            ahData(0) = oDP.ArrLow
            ahData(1) = oDP.ArrHigh

            For Each kvp In slFormingPatterns
                tPattern = CType(kvp.Value, modCommonPattern.structPatterns)
                oBlob = CType(tPattern.oBlob, CBlob)
                ' Each line is drawn across its own key span, from its first pivot to its end
                ' record.
                DrawPatternLines(oBlob, tPattern.tKey.nStartRec, tPattern.tKey.nEndRec, tPattern.nDirection, tPattern.tKey.nType, oPlot, oDP)
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Sub

    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sDebugInfo As String = String.Empty
        Try
            '// declare private members
            Dim ahData(1)() As Single
            Dim nLine As Integer
            Dim nFormRec As Integer
            Dim oBlob As CBlob
            Dim oML As New CMultiLines
            Dim anPrevRec(1) As Integer
            Dim afPrevPrice(1) As Single

            '// fill data arrays
            ReDim ahData(1)
            ahData(0) = oDP.ArrLow
            ahData(1) = oDP.ArrHigh

            '// grab blob information from first record
            nFormRec = oDP.FindRecordByDate(tResult.dFormDate)
            '// if an invalid record has been found, exit
            If nFormRec < 0 Then Exit Sub
            ' These are set here because this path does not go through RunPatterns, and
            ' DrawPatternLines reads mbDrawATRBand.
            mfATRMultiplier = mafParamValue(enuPARMS.enuParmATRMultiplier)
            mbDrawATRBand = Not (mafParamValue(enuPARMS.enuParmDrawATRBand) = 0)
            '// decode bitset
            oBlob = CBlob.DecodeBlob(tResult.anBlobData, nFormRec, mfATRMultiplier, oDP)
            ' A blob whose bits failed to decode is not drawn.
            If oBlob.bHasError Then Exit Sub
            nLine = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0))
            ' The line is drawn over the span the caller asks for, not over the span stored in the
            ' pattern key.
            DrawPatternLines(oBlob, nStartRec, nEndRec, tResult.nDirection, tResult.nType, oPlot, oDP)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Sub

#Region "Plotting"
    ''' <summary>
    ''' Draws one horizontal segment at the line price between two records, and optionally two more
    ''' segments one scaled ATR above and below it.
    ''' </summary>
    Private Sub DrawPatternLines(ByVal oBlob As CBlob, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nDirection As enuSignalSign, ByVal nType As enuPatternType, ByVal oPlot As CSystemPlotBase, ByVal oDP As CNSDPBase)
        Dim ahData(1)() As Single
        Dim pnBoxRecs(1) As Integer
        Dim pfBoxValues(1) As Single

        ahData(0) = oDP.ArrLow
        ahData(1) = oDP.ArrHigh
        ReDim pnBoxRecs(1), pfBoxValues(1)

        Dim nColorsIndex As Short
        ' Only formed patterns take a breakout colour picked from their direction; forming and
        ' expired lines share the forming-line colour.
        If nType = enuPatternType.enuPatternFormed Then
            nColorsIndex = CShort(CTrendline.SignToData(nDirection))
        Else
            nColorsIndex = nFORMINGLINE
        End If

        pnBoxRecs(0) = nStartRec
        pnBoxRecs(1) = nEndRec
        pfBoxValues(0) = oBlob.fLinePrice
        pfBoxValues(1) = oBlob.fLinePrice

        ' Both points have the same price, so the segment is flat; for example, a line at 100 from
        ' record 40 to record 90 joins (40, 100) and (90, 100).
        oPlot.PlotPricePolyLine(pnBoxRecs, pfBoxValues, 2, manLineColor(nColorsIndex), manLineStyle(nColorsIndex), manLineWidth(nColorsIndex))

        'if mdrawatrband flag is set... draw atr band
        If mbDrawATRBand Then
            ' fATR already includes the ATR multiplier applied when the line was created, so with
            ' a line at 100 and an fATR of 2 the band edges are 102 and 98.
            pfBoxValues(0) = (oBlob.fLinePrice + oBlob.fATR)
            pfBoxValues(1) = (oBlob.fLinePrice + oBlob.fATR)
            oPlot.PlotPricePolyLine(pnBoxRecs, pfBoxValues, 2, manLineColor(nATRBAND), manLineStyle(nATRBAND), manLineWidth(nATRBAND))
            pfBoxValues(0) = (oBlob.fLinePrice - oBlob.fATR)
            pfBoxValues(1) = (oBlob.fLinePrice - oBlob.fATR)
            oPlot.PlotPricePolyLine(pnBoxRecs, pfBoxValues, 2, manLineColor(nATRBAND), manLineStyle(nATRBAND), manLineWidth(nATRBAND))
        End If
    End Sub
#End Region

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sDebugInfo As String = String.Empty
        Try
            ' Codes are the pattern code followed by the pivot count that DumpPattern writes, with
            ' counts of five or more shown as "5+". The match is case-sensitive, and a code
            ' outside these families returns Nothing.
            Select Case sCode
                Case "SB1"
                    PatternDescriptionFromCode = "Support Break(1)"
                Case "SB2"
                    PatternDescriptionFromCode = "Support Break(2)"
                Case "SB3"
                    PatternDescriptionFromCode = "Support Break(3)"
                Case "SB4"
                    PatternDescriptionFromCode = "Support Break(4)"
                Case "SB5+"
                    PatternDescriptionFromCode = "Support Break(5+)"
                Case "SR1"
                    PatternDescriptionFromCode = "Support Reversal(1)"
                Case "SR2"
                    PatternDescriptionFromCode = "Support Reversal(2)"
                Case "SR3"
                    PatternDescriptionFromCode = "Support Reversal(3)"
                Case "SR4"
                    PatternDescriptionFromCode = "Support Reversal(4)"
                Case "SR5+"
                    PatternDescriptionFromCode = "Support Reversal(5+)"
                Case "RB1"
                    PatternDescriptionFromCode = "Resistance Break(1)"
                Case "RB2"
                    PatternDescriptionFromCode = "Resistance Break(2)"
                Case "RB3"
                    PatternDescriptionFromCode = "Resistance Break(3)"
                Case "RB4"
                    PatternDescriptionFromCode = "Resistance Break(4)"
                Case "RB5+"
                    PatternDescriptionFromCode = "Resistance Break(5+)"
                Case "RR1"
                    PatternDescriptionFromCode = "Resistance Reversal(1)"
                Case "RR2"
                    PatternDescriptionFromCode = "Resistance Reversal(2)"
                Case "RR3"
                    PatternDescriptionFromCode = "Resistance Reversal(3)"
                Case "RR4"
                    PatternDescriptionFromCode = "Resistance Reversal(4)"
                Case "RR5+"
                    PatternDescriptionFromCode = "Resistance Reversal(5+)"
                Case Else
                    If sCode.StartsWith("EXP") Then
                        PatternDescriptionFromCode = "Expired Line"
                    ElseIf sCode.StartsWith("FORMING") Then
                        PatternDescriptionFromCode = "Forming Line"
                    End If
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Dim sDebugInfo As String = String.Empty
        Try
            'define points to return
            GetAllPatternCodes = New String() {"SB1", "SB2", "SB3", "SB4", "SB5+", _
                                                "SR1", "SR2", "SR3", "SR4", "SR5+", _
                                                "RB1", "RB2", "RB3", "RB4", "RB5+", _
                                                "RR1", "RR2", "RR3", "RR4", "RR5+", _
                                                "EXP1", "EXP2", "EXP3", "EXP4", "EXP5+", _
                                                "FORMING1", "FORMING2", "FORMING3", "FORMING4", "FORMING5+"}
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sDebugInfo As String = String.Empty
        Try
            Dim sCode As String
            Dim sLength As String
            Dim sTerm As String
            Dim sNumber As String
            ' The key is split into term, pattern code, length and pivot count; the code handed
            ' back is the pattern code with the count appended, for example "SB" and "3" give
            ' "SB3".
            ParseThePatternKey(sKey, sTerm, sCode, sLength, sNumber)
            Return sCode & sNumber
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' State of one line, shared by reference between the forming list and the scan, so changes
    ''' such as bInBand persist from bar to bar. nDataSelection 0 is labelled support (S) and 1
    ''' resistance (R) by the dump routines.
    ''' </summary>
    Public Class CBlob
        Public nDataSelection As CTrendline.enuDataSelection
        Public nDataSign As Integer
        Public bInBand As Boolean
        Public nNumPivots As Integer
        Public fLinePrice As Single
        Public fATR As Single
        Public nPivotTerm As enuTerm
        Public bHasError As Boolean

        Public Function EncodeBlob(ByVal nStartRec As Integer, ByVal nEndRec As Integer) As Byte()
            Dim sDebugInfo As String = String.Empty
            Try
                Dim oEncoder As New CBitEncoder
                Dim aByte() As Byte
                ' Field widths: 1 bit for the series, 1 for the band flag, 6 for the pivot count
                ' (room for 0 to 63) and 2 for the term (0 to 3), then the two singles. DecodeBlob
                ' must read the fields in this same order and with these widths.
                oEncoder.OpenBitEncoder(8)
                oEncoder.Encode(1, nDataSelection)
                oEncoder.Encode(1, bInBand)
                oEncoder.Encode(6, nNumPivots)
                oEncoder.Encode(2, nPivotTerm)
                oEncoder.Encode(fLinePrice)
                ' nDataSign is not stored, because DecodeBlob rebuilds it from the series. The
                ' start and end records are not written into the bits either; the record span
                ' travels in the pattern key.
                oEncoder.Encode(fATR)
                aByte = oEncoder.CloseBitEncoder
                ' The error flag accumulates, so an earlier error is never cleared by a later
                ' successful encode.
                bHasError = bHasError Or oEncoder.HasError
                EncodeBlob = aByte
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Function
        Public Shared Function DecodeBlob(ByVal aByte() As Byte, ByVal nFormRec As Integer, ByVal fATRMultiplier As Single, ByVal oDP As CNSDPBase) As CBlob
            Dim sDebugInfo As String = String.Empty
            Try
                Dim oDecoder As New CBitEncoder
                Dim oBlob As New CBlob
                '// check params
                If nFormRec < 0 Or nFormRec >= oDP.NumRec Then DecodeBlob = Nothing : Exit Function
                '// decode
                oDecoder.OpenBitDecoder(aByte)
                oBlob.nDataSelection = CType(oDecoder.Decode(1, GetType(Integer)), CTrendline.enuDataSelection)
                oBlob.bInBand = CType(oDecoder.Decode(1, GetType(Boolean)), Boolean)
                oBlob.nNumPivots = CType(oDecoder.Decode(6, GetType(Integer)), Integer)
                oBlob.nPivotTerm = CType(oDecoder.Decode(2, GetType(Integer)), enuTerm)
                ' fATR comes back exactly as it was stored, already scaled; the multiplier
                ' argument is not applied again here.
                oBlob.fLinePrice = CType(oDecoder.Decode(GetType(Single)), Single)
                oBlob.fATR = CType(oDecoder.Decode(GetType(Single)), Single)
                oDecoder.CloseBitDecoder()
                oBlob.bHasError = (oBlob.bHasError Or oDecoder.HasError)

                ' Rebuilds the sign from the series, since the sign is not part of the encoded
                ' bits.
                oBlob.nDataSign = CTrendline.MakeSign(oBlob.nDataSelection)
                DecodeBlob = oBlob
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Function
    End Class

    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Dim sDebugInfo As String = String.Empty
            Try
                ' Tells the host that results carry a pivot term, which is part of every pattern
                ' key built in DumpPattern.
                UsesTerm = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
            End Try
        End Get
    End Property

#Region "Additional Functions, Measurements"
    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sDebugInfo As String = String.Empty
        Try


            ' Returns no values here; the measurements for each pattern are filled in by
            ' DumpPattern when the pattern is stored.
            CalculateSystemMeasurements = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sDebugInfo)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDebugInfo, False)
        End Try
    End Function
#End Region

#Region "Pattern Support Resistance 3"
    Private Sub RunPatterns(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As IOTSystemPlot, ByVal atResults() As TypePatternResult, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList)

        Dim oBlob As CBlob
        Dim kvp As DictionaryEntry
        Dim oTLData As CTrendline.structData

        'setup parameters into private memebers
        mnPivotTerm = CType(mafParamValue(enuPARMS.enuParmPivotTerm), CTrendline.enuPivotTerms)
        mnFindReversals = CType(mafParamValue(enuPARMS.enuParmFindReversals), CTrendline.enuExtendStop)
        mfATRMultiplier = mafParamValue(enuPARMS.enuParmATRMultiplier)
        mfCorrelationCoeff = mafParamValue(enuPARMS.enuParmCorrelationCoeff)
        mnMinLength = CInt(mafParamValue(enuPARMS.enuParmMinLength))
        mnMaxLength = CInt(mafParamValue(enuPARMS.enuParmMaxLength))
        mbAllowOnePivotBreak = Not (mafParamValue(enuPARMS.enuParmAllowOnePivotBreak) = 0)
        mbDrawATRBand = Not (mafParamValue(enuPARMS.enuParmDrawATRBand) = 0)
        nPatternsToReturn = CType(mafParamValue(enuPARMS.enuParmPatterns), modCommonPattern.enuPatterns)

        'create trendline data structure
        oTLData = New CTrendline.structData(oDP.ArrLow(), oDP.ArrHigh(), oDP.ArrClose(), oDP, False)
        'initialize average true range in trendline data structure
        oTLData.InitAverageTrueRange(14, oIndicatorLib)

        ' True means a prior result failed to rebuild or its blob decoded with an error; both
        ' lists are then emptied so the scan starts fresh instead of mixing in broken lines.
        If RebuildPatterns(atResults, slPatternData, slFormingData, oTLData) Then
            atResults = Nothing
            slPatternData = New SortedList
            slFormingData = New SortedList
        End If

        Dim nTermBits As Integer
        Dim nPivotTerm As Integer
        Dim slBrokenPatterns As New SortedList
        ' Walks the terms from 2 down to 0 while testing bit masks 4, 2 and 1 against the
        ' pivot-term parameter. For example, a mask of 5 (4 + 1) scans terms 2 and 0 and skips
        ' term 1.
        nTermBits = 4
        nPivotTerm = 2
        While nPivotTerm >= 0
            If (nTermBits And mnPivotTerm) <> 0 Then
                'create new barbs object
                oTLData.InitPivotPoints(CType(nPivotTerm, enuTerm), oIndicatorLib)

                'loop through the value list
                For Each kvp In slFormingData
                    'convert base class to barbs
                    oBlob = CType(CType(kvp.Value, structPatterns).oBlob, CBlob)
                    ' Only lines of the current term are copied into the working list. New lines,
                    ' removals and the final forming dump all act on this copy, not on
                    ' slFormingData.
                    If oBlob.nPivotTerm = oTLData.nPivotTerm Then slBrokenPatterns.Add(kvp.Key, kvp.Value)
                Next

                'scan for breaks/expirations/barbs?
                PatternSupportResistance(nStartRec, nEndRec, oTLData, slPatternData, slBrokenPatterns)

                ' The working list is emptied so the next term starts with only its own lines.
                slBrokenPatterns.Clear()
            End If
            'decrement term bits
            nTermBits = nTermBits >> 1
            nPivotTerm -= 1
        End While

        ' Releases spare capacity in the result list once all terms are done.
        slPatternData.TrimToSize()

    End Sub

    ''' <summary>
    ''' Runs the bar loop for one pivot term. Each bar first adds any new lines and then tests every
    ''' open line; whatever is still open after the last bar is stored as forming.
    ''' </summary>
    Private Sub PatternSupportResistance(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList)
        Dim anFirstPivot(1) As Integer
        ' Starts zeroed for each term and is updated by CutoffLevel; index 0 serves one series and
        ' index 1 the other.
        Dim atCutoff(1) As structCutoff
        ' The earliest start record of the open lines, per series, limits how far back
        ' FindNewLines may start new lines.
        anFirstPivot = FindFirstPivot(oTLData, slFormingData)
        Dim nRec As Integer
        Dim nFormingIndex As Integer
        Dim nBar As Integer
        Dim oPattern As structPatterns
        For nRec = nStartRec To nEndRec
            ' Find new trendline, if there is one
            FindNewLines(nRec, oTLData, anFirstPivot, slFormingData, atCutoff)
            ' Iterates backwards so that RemoveAt does not shift an entry that has not yet been
            ' visited.
            For nBar = slFormingData.Count() - 1 To 0 Step -1
                'turn on flag
                Dim bValidBarb As Boolean = True
                Dim oBlob As CBlob
                oPattern = CType(slFormingData.GetByIndex(nBar), structPatterns)
                oBlob = CType(oPattern.oBlob, CBlob)
                ' The line's start pivot must be the extreme of the N bars before it: the highest
                ' high for a high line, the lowest low for a low line. With N = 5 and a start at
                ' record 20, bars 15 to 19 are checked; near the start of the data the range is
                ' clamped at 0. The outcome depends only on the line's start, not on the current
                ' bar.
                For nFormingIndex = Math.Max(0, oPattern.tKey.nStartRec - CInt(MyBase.ParameterValue(enuPARMS.enuParmHLOverNPeriods))) To oPattern.tKey.nStartRec - 1
                    If oBlob.nDataSelection = CTrendline.enuDataSelection.High Then
                        If oTLData.oDP.High(nFormingIndex) > oTLData.oDP.High(oPattern.tKey.nStartRec) Then
                            bValidBarb = False : Exit For
                        End If
                    ElseIf oBlob.nDataSelection = CTrendline.enuDataSelection.Low Then
                        If oTLData.oDP.Low(nFormingIndex) < oTLData.oDP.Low(oPattern.tKey.nStartRec) Then
                            bValidBarb = False : Exit For
                        End If
                    End If
                Next nFormingIndex
                'Check if trendline is broken or is no longer valid
                If ProcessLine(nRec, oTLData, oPattern, slPatternData, slFormingData) Or (Not bValidBarb) Then
                    slFormingData.RemoveAt(nBar)
                    oBlob = CType(oPattern.oBlob, CBlob)
                    ' If the removed line set the series' earliest start, the limit is recomputed
                    ' from the lines that remain; otherwise FindNewLines would keep using a start
                    ' that no longer exists.
                    If anFirstPivot(oBlob.nDataSelection) = oPattern.tKey.nStartRec Then
                        anFirstPivot(oBlob.nDataSelection) = FindFirstPivot(oTLData, slFormingData)(oBlob.nDataSelection)
                    End If
                End If
            Next nBar
        Next nRec
        For nBar = slFormingData.Count() - 1 To 0 Step -1
            oPattern = CType(slFormingData.GetByIndex(nBar), structPatterns)
            ' Open lines are stored as forming, running to the last record with no direction,
            ' under the "FORMING" code.
            oPattern.tKey.nEndRec = oTLData.NumRec - 1
            oPattern.tKey.nType = enuPatternType.enuPatternForming
            oPattern.nDirection = enuSignalSign.enuNone
            DumpPattern("FORMING", oPattern, oTLData, slPatternData)
        Next
    End Sub

    '// ====================================================================================================
    '// PROCEDURAL STEP #1: (BarsBack rule)find (possibly) new trendline
    Private Sub FindNewLines(ByVal nBar As Integer, ByVal oTLData As CTrendline.structData, ByRef anFirstPivot() As Integer, ByRef slFormingData As SortedList, ByRef atCutoff() As structCutoff)
        Dim afData() As Single
        Dim anPivot() As Integer
        Dim fATR As Single
        Dim fLinePrice As Single
        Dim fVisibility As Single
        Dim fStartLimit As Single
        Dim fOpenAngle As Single
        Dim fNearLimit As Single
        Dim nStopRec As Integer
        Dim nSameLevelPivots As Integer
        Dim nPivot As Integer
        Dim nDataSign As Integer
        Dim nDataSelection As Integer
        Dim nLengthStopRec As Integer

        ' Handles both data series in turn; a series with no usable pivot is skipped.
        For nDataSelection = 0 To 1
            ' Find first pivot for the current series
            nPivot = Math.Min(anFirstPivot(nDataSelection), oTLData.Pivots.PivotFoundAt(nDataSelection)(nBar))
            ' No pivots at all!
            If nPivot < 0 Then Continue For
            ' Unpack the data into the local variables for easier access
            afData = oTLData.ArrData(nDataSelection)
            fStartLimit = afData(nPivot)
            fLinePrice = afData(nBar)
            nDataSign = CTrendline.MakeSign(nDataSelection)
            'calculate average true range
            fATR = oTLData.afATR(nBar) * mfATRMultiplier
            'calculate visibility multiplier
            mfVisibilityMultiplier = CSng(10.0 * (1 - mfCorrelationCoeff ^ 2))
            fVisibility = fATR * mfVisibilityMultiplier * nDataSign
            ' With a sign of +1, a scaled ATR of 2 and a visibility multiplier of 1.9, a price of
            ' 100 gives a near limit of 103.8. A pivot at 103 passes the test below (103 - 103.8
            ' <= 0), and a pivot at 104 does not.
            fNearLimit = fLinePrice + fVisibility
            ' If the pivot is below for Support (above for Resistance) ATR band then check higher pivots
            If (fStartLimit - fNearLimit) * nDataSign <= 0 Then
                ' Find out the cutoff line for the current bar
                anPivot = oTLData.Pivots.PivotIndex(nDataSelection)
                ' Running extreme of the data since the latest pivot; a candidate pivot must reach
                ' at least this level so that no bar between it and now stands further out.
                fOpenAngle = CutoffLevel(nBar, oTLData.Pivots.PivotFoundAt(nDataSelection)(nBar), afData, oTLData, nDataSelection, atCutoff)
                ' Remember the first pivot found for the current series
                nStopRec = anFirstPivot(nDataSelection)
                'loop through higher pivots until a good trendline is found
                While (fStartLimit - fNearLimit) * nDataSign <= 0
                    ' Set current index into table of pivots
                    nLengthStopRec = anPivot(nPivot)
                    ' If the next pivot is above the cutoff line, use the next pivot
                    If nPivot < nStopRec AndAlso (fStartLimit - fOpenAngle) * nDataSign >= 0 Then

                        'calculate the number of same level pivots to include into a regression
                        FindSameLevelPivots(nDataSelection, fATR, oTLData, nPivot, nSameLevelPivots, fLinePrice)
                        ' Moved back at once, so later bars only look at pivots older than this
                        ' new line.
                        anFirstPivot(nDataSelection) = nPivot
                        'Process new line
                        Dim tCBlob As CBlob = New CBlob
                        'SETUP A PATTERNS
                        Dim tPattern As structPatterns
                        tPattern.oBlob = tCBlob
                        tCBlob.fATR = fATR
                        tCBlob.fLinePrice = fLinePrice
                        tCBlob.nDataSelection = CType(nDataSelection, CTrendline.enuDataSelection)
                        tCBlob.nDataSign = nDataSign
                        tCBlob.nNumPivots = nSameLevelPivots
                        tCBlob.nPivotTerm = oTLData.nPivotTerm
                        ' The key starts at the oldest same-level pivot, so a second attempt at
                        ' the same pivot is caught by the Contains check below.
                        tPattern.tKey.nStartRec = nPivot
                        tPattern.tKey.nType = enuPatternType.enuPatternForming
                        ' nFormRec records the bar on which the line was found; the dump routines
                        ' compare the end bar with it.
                        tPattern.nFormRec = nBar
                        If Not slFormingData.Contains(tPattern.tKey) Then
                            slFormingData.Add(tPattern.tKey, tPattern)
                        End If
                        ' Set the lower limit for the pivot closeness calculations
                        fOpenAngle = fStartLimit
                    End If
                    ' Move to the next pivot
                    nLengthStopRec = oTLData.Pivots.PivotIndex(nDataSelection)(nPivot) - 1
                    ' Stops when no older pivot exists; the loop otherwise ends at the first pivot
                    ' beyond the near limit.
                    If nLengthStopRec < 0 Then Exit While
                    nPivot = oTLData.Pivots.TablePivots(nDataSelection)(nLengthStopRec)
                    fStartLimit = afData(nPivot)
                End While
            End If
        Next nDataSelection
    End Sub
    '// ====================================================================================================
    '// PROCEDURAL STEP #2: compute new cutoff line
    Private Function CutoffLevel(ByVal nBar As Integer, ByVal nPivot As Integer, ByVal afData() As Single, ByVal oTLData As CTrendline.structData, ByVal nDataSelection As Integer, ByRef atCutoff() As structCutoff) As Single
        Dim nDataSign As Integer
        Dim nStartStopRec As Integer
        Dim nBar2 As Integer
        Dim tCutoff As structCutoff


        nDataSign = CTrendline.MakeSign(nDataSelection)
        ' The cache is copied out, updated and written back, because structCutoff is a value type.
        tCutoff = atCutoff(nDataSelection)

        With tCutoff
            ' On the same pivot, only bars after the last scanned one are examined, so each bar is
            ' read at most once for a given pivot; a new pivot restarts the scan at that pivot.
            If .nPivot = nPivot Then
                nStartStopRec = .nLastBar + 1
            Else
                nStartStopRec = nPivot + 1
                .fCutoff = afData(nPivot)
                .nPivot = nPivot
            End If
            For nBar2 = nStartStopRec To nBar
                ' Moves the cutoff outward in the sign direction. With a sign of +1, a pivot at 50
                ' and bars of 48, 53 and 51, the cutoff becomes 53.
                If (.fCutoff - afData(nBar2)) * nDataSign < 0 Then
                    .fCutoff = afData(nBar2)
                End If
            Next nBar2
            .nLastBar = nBar
            CutoffLevel = .fCutoff
        End With
        atCutoff(nDataSelection) = tCutoff
    End Function
    '// ====================================================================================================
    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    'blob
    '1. boolean: in band flag
    '2. integer: number of same level pivots
    '3. float: line price
    '4. float: atr
    '5. int: data selection
    '6. int:  data sign
    'Process existing trendlines
    'Returns: True - terminate trendline
    '         False - continue trendline
    Private Function ProcessLine(ByVal nBar As Integer, ByVal oTLData As CTrendline.structData, ByVal tPattern As structPatterns, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList) As Boolean
        ' Runs once per bar for each open line. A reversal can be recorded and the line still stay
        ' open; a break or an expiry ends the line.
        Dim fPrice As Single
        Dim fStartPrice As Single
        Dim fClosePrice As Single
        Dim fVisibility As Single
        Dim bDone As Boolean
        Dim oBlob As CBlob

        ' Changes to the blob persist in the list entry because the blob is a reference object;
        ' changes to tPattern stay on this local copy.
        oBlob = CType(tPattern.oBlob, CBlob)
        fClosePrice = oTLData.ArrClose(nBar)
        fPrice = oTLData.ArrData(CInt(oBlob.nDataSelection))(nBar)
        ' Half the width of the ATR band, signed by the series; despite its name it is an offset,
        ' not a price.
        fStartPrice = (oBlob.fATR) * (oBlob.nDataSign)
        mfVisibilityMultiplier = CSng(10.0 * (1 - mfCorrelationCoeff ^ 2))
        fVisibility = (oBlob.fATR * mfVisibilityMultiplier * oBlob.nDataSign)

        ' The price is in the band once it reaches the near edge: with a sign of +1, a line at 100
        ' and an ATR of 2, any price of 98 or more counts.
        If (fPrice - (oBlob.fLinePrice - fStartPrice)) * oBlob.nDataSign >= 0 Then
            oBlob.bInBand = True
        ElseIf oBlob.bInBand Then
            'Dump reversal
            DumpReversal(nBar, tPattern, oTLData, slPatternData)
            ' Resets only the local copy after DumpReversal changed it to formed.
            tPattern.tKey.nType = enuPatternType.enuPatternForming

            oBlob.bInBand = False
        End If

        ' A break is a close beyond the far edge of the band; in the same example, a close above
        ' 102.
        If (fClosePrice - (oBlob.fLinePrice + fStartPrice)) * oBlob.nDataSign > 0 Then
            ' Lines with a single pivot record a break only when the parameter allows it, but the
            ' line ends either way.
            If oBlob.nNumPivots >= 2 OrElse mbAllowOnePivotBreak Then
                DumpBreak(nBar, tPattern, oTLData, slPatternData)
            End If
            bDone = True
        ElseIf ((fPrice - (oBlob.fLinePrice - fVisibility)) * oBlob.nDataSign) < 0 OrElse (nBar - tPattern.tKey.nStartRec > mnMaxLength) Then 'exceeds close band
            tPattern.tKey.nEndRec = nBar - 1
            tPattern.nDirection = enuSignalSign.enuNone
            tPattern.tKey.nType = enuPatternType.enuPatternExpired
            bDone = True
        End If
        ProcessLine = bDone
    End Function

    Private Function FindFirstPivot(ByVal oTLData As CTrendline.structData, ByRef slFormingData As SortedList) As Integer()
        '   This function searches through the forming lines to find the earliest pivot for each 
        '   data series. It looks at all forming lines not just the last added one because when 
        '   the last one is deleted, pivot needs to be reset for the data selection. Perhaps it 
        '   needs to be rewritten with a flag that goes with the added last line to indicate that 
        '   data selection should be reset or, better yet, deleted when nPivot lines are scanned 
        '   to make a new line then to reset.
        Dim anReturn(1) As Integer
        Dim kvp As DictionaryEntry
        ' NumRec - 1 means no open line for that series, so a later minimum falls back to the
        ' pivot found at the bar.
        anReturn(0) = oTLData.NumRec - 1
        anReturn(1) = oTLData.NumRec - 1
        Dim oBlob As CBlob
        Dim oPat As structPatterns
        For Each kvp In slFormingData
            oPat = CType(kvp.Value, structPatterns)
            oBlob = CType(CType(kvp.Value, structPatterns).oBlob, CBlob)
            If oPat.tKey.nStartRec < anReturn(oBlob.nDataSelection) Then anReturn(oBlob.nDataSelection) = oPat.tKey.nStartRec
        Next
        Return anReturn
    End Function
    '// ====================================================================================================
    '/////////////////////////////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    '// Find the most recent pivot point of the same level as the one that is part of the accepted barb
    Private Sub FindSameLevelPivots(ByVal nDataSelection As Integer, ByVal fATR As Single, ByVal oTLData As CTrendline.structData, ByRef nPivot As Integer, ByRef nNumPivots As Integer, ByRef fLinePrice As Single)

        Dim afData() As Single
        Dim anPivot() As Integer
        Dim anTablePivots() As Integer
        Dim bCloseEnough As Boolean
        Dim fUpperLimit As Single
        Dim fLowerLimit As Single
        Dim fData As Single
        Dim fValue As Single
        Dim nStopRec As Integer
        Dim nDataSign As Integer
        Dim nLastPivot As Integer

        ' PivotIndex maps a record to its position in the pivot table, and TablePivots maps a
        ' position back to a record; stepping a position down by one reaches the next older pivot.
        anPivot = oTLData.Pivots.PivotIndex(nDataSelection)
        anTablePivots = oTLData.Pivots.TablePivots(nDataSelection)

        ' Set the end search parameter for the outer loop
        nStopRec = anPivot(nPivot) - 1
        ' Factor direction in for easy compare computations
        nDataSign = CTrendline.MakeSign(nDataSelection)

        ' Set the tolerance limits
        afData = oTLData.ArrData(nDataSelection)
        ' The tolerance band is one scaled ATR on each side of the accepted pivot's value.
        fUpperLimit = afData(nPivot) + (fATR * nDataSign)
        fLowerLimit = afData(nPivot) - (fATR * nDataSign)
        fValue = afData(nPivot)

        ' Initialize pivot level counters, remember the last pivot checked
        nLastPivot = anTablePivots(anPivot(nPivot))
        ' The accepted pivot counts as the first member, and its value starts the average.
        nNumPivots = 1
        fLinePrice = fValue

        ' Look for close enough same level pivots
        bCloseEnough = True
        ' Loop backward from the last pivot
        For nStopRec = anPivot(nPivot) - 1 To 0 Step -1

            ' Value of the next older pivot in the table.
            fData = afData(anTablePivots(nStopRec))

            ' Check if the barb is over the upper band
            If (fData - fUpperLimit) * nDataSign > 0 Then Exit For
            'Test for break of lower band
            If (fData - fLowerLimit) * nDataSign >= 0 Then
                nPivot = anTablePivots(nStopRec)
                nNumPivots += 1
                'add value together to find average
                fValue += afData(nPivot)
                'find average
                fLinePrice = fValue / nNumPivots
            End If

        Next nStopRec

    End Sub
    '/////////////////////////////////////////////////////////////////////////////////////////////////////


    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    'Dump a reversal
    Private Sub DumpReversal(ByVal nEndRec As Integer, ByRef tPattern As structPatterns, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList)
        Dim oBlob As CBlob
        Dim sPatternCode As String
        Dim sCode() As String
        ' The code starts with S for series 0 and R for series 1, followed by R for reversal.
        sCode = New String() {"S", "R"}
        oBlob = CType(tPattern.oBlob, CBlob)
        sPatternCode = sCode(oBlob.nDataSelection) & "R"
        If tPattern.nFormRec < nEndRec Then
            tPattern.tKey.nEndRec = nEndRec - 1
            tPattern.nDirection = enuSignalSign.enuNone
            tPattern.tKey.nType = enuPatternType.enuPatternExpired
        End If
        ' Whatever the check above set, the pattern is stored as formed on the exit bar. Its
        ' direction is the opposite of the series sign, whereas a break uses the sign itself.
        tPattern.nFormRec = nEndRec
        tPattern.tKey.nEndRec = nEndRec
        tPattern.nDirection = CType(-oBlob.nDataSign, enuSignalSign)
        tPattern.tKey.nType = enuPatternType.enuPatternFormed
        DumpPattern(sPatternCode, tPattern, oTLData, slPatternData)
    End Sub

    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    'Dump a break
    Private Sub DumpBreak(ByVal nEndRec As Integer, ByRef tPattern As structPatterns, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList)
        Dim oBlob As CBlob
        Dim sPatternCode As String
        Dim sCode() As String
        sCode = New String() {"S", "R"}
        oBlob = CType(tPattern.oBlob, CBlob)
        ' The code starts with S or R by series, followed by B for break.
        sPatternCode = sCode(oBlob.nDataSelection) & "B"
        If tPattern.nFormRec < nEndRec Then
            tPattern.tKey.nEndRec = nEndRec - 1
            tPattern.nDirection = enuSignalSign.enuNone
            tPattern.tKey.nType = enuPatternType.enuPatternExpired
        End If
        tPattern.nFormRec = nEndRec
        tPattern.tKey.nEndRec = nEndRec
        ' A break takes the direction of the series sign, the opposite of a reversal on the same
        ' line.
        tPattern.nDirection = CType(oBlob.nDataSign, enuSignalSign)
        tPattern.tKey.nType = enuPatternType.enuPatternFormed
        DumpPattern(sPatternCode, tPattern, oTLData, slPatternData)
    End Sub

    'Dump a pattern (line)
    'build pattern name code for reversal

    Private Sub DumpPattern(ByVal sPatternCode As String, ByRef tPattern As structPatterns, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList)

        Dim oBlob As CBlob
        Dim afMeasurments(3) As Single


        oBlob = CType(tPattern.oBlob, CBlob)

        ' Only the first pattern stored for a key is kept, so later dumps with the same key are
        ' ignored.
        If Not slPatternData.Contains(tPattern.tKey) Then
            'populate structure
            tPattern.sSlopeCode = LengthDescriptor(tPattern.tKey.nEndRec - tPattern.tKey.nStartRec)
            tPattern.sTimeCode = CStr(IIf(oBlob.nNumPivots >= 5, "5+", oBlob.nNumPivots))
            tPattern.sPatternCode = sPatternCode
            tPattern.nTerm = oTLData.nPivotTerm
            tPattern.sPatternKey = MyBase.MakePatternKey(tPattern.nTerm, tPattern.sPatternCode, tPattern.sSlopeCode, tPattern.sTimeCode)
            tPattern.sDescription = PatternDescription(tPattern.sPatternKey)
            tPattern.sPatternName = msName
            'create patterns
            If sPatternCode = "SR" OrElse sPatternCode = "RR" Then
                afMeasurments(1) = -1
                If mnFindReversals = CTrendline.enuExtendStop.StopAtBreak Then Exit Sub
            ElseIf sPatternCode = "SB" OrElse sPatternCode = "RB" Then
                afMeasurments(1) = 1
                If mnFindReversals = CTrendline.enuExtendStop.StopAtBounce Then Exit Sub
            End If
            'populate measurment 
            afMeasurments(enuMEAS.Num_Pivots) = oBlob.nNumPivots
            afMeasurments(enuMEAS.Pivot_Term) = oTLData.nPivotTerm
            afMeasurments(enuMEAS.Length) = tPattern.tKey.nEndRec - tPattern.tKey.nStartRec
            'assign
            tPattern.afMeasurments = afMeasurments
            tPattern.anBlobData = oBlob.EncodeBlob(tPattern.tKey.nStartRec, tPattern.tKey.nEndRec)
            ' The pattern filter parameter is applied inside AddNewPattern, not here.
            AddNewPattern(tPattern, slPatternData, oTLData.oDP, nPatternsToReturn)
        End If

    End Sub

    ''' <summary>
    ''' Returns False when there are no prior results, and True when any result fails to rebuild or
    ''' its blob reports an error, which makes RunPatterns discard both lists.
    ''' </summary>
    Private Function RebuildPatterns(ByVal atResults() As TypePatternResult, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList, ByVal oData As CTrendline.structData) As Boolean
        Dim nIndex As Integer
        Dim tPattern As structPatterns
        If Not atResults Is Nothing Then
            'PUT DATA BACK INTO THE PATTERNDATA LIST & SORT IT
            mfATRMultiplier = mafParamValue(enuPARMS.enuParmATRMultiplier)
            For nIndex = 0 To atResults.Length - 1
                ' The first rebuild fills nFormRec, which the blob decode below needs to check the
                ' record range.
                RebuildPatterns = RebuildPatterns Or tPattern.RebuildPattern(atResults(nIndex), oData.oDP)
                tPattern.oBlob = CBlob.DecodeBlob(atResults(nIndex).anBlobData, tPattern.nFormRec, mfATRMultiplier, oData.oDP)
                ' A blob that fails the record check comes back as Nothing, and that result is
                ' left out of both lists.
                If Not (tPattern.oBlob Is Nothing) Then
                    RebuildPatterns = RebuildPatterns Or CType(tPattern.oBlob, CBlob).bHasError
                    tPattern.RebuildPattern(atResults(nIndex), oData.oDP)
                    ' Forming results go back into the open-line list to be scanned further; all
                    ' other results go into the finished list. Duplicate keys are skipped in both.
                    If tPattern.tKey.nType = enuPatternType.enuPatternForming Then
                        If Not slFormingData.Contains(tPattern.tKey) Then
                            ' structPatterns is a structure, so each Add stores a copy; reusing
                            ' one variable across the loop does not make entries alias, and each
                            ' entry gets its own decoded blob.
                            slFormingData.Add(tPattern.tKey, tPattern)
                        End If
                    Else
                        If Not slPatternData.Contains(tPattern.tKey) Then
                            slPatternData.Add(tPattern.tKey, tPattern)
                        End If
                    End If
                End If
            Next nIndex
            Exit Function
        End If
    End Function
#End Region

End Class
