' Finds straight trend lines fitted through pivots of price lows, highs and closes, or of an
' indicator series, and sorts each into a break, reversal, still-forming line or expired line.
' Every search and full-plot entry point calls RunPatterns. RunPatterns copies the parameter
' values into member fields, builds the data structure and optionally reloads earlier results.
' Then, for each selected pivot term, it first re-extends lines that were still forming and then
' searches new pivots. ExtendLine carries a line forward to its break, bounce or expiry, and
' DumpPattern filters each outcome and stores it in a sorted list with a compact bit-packed CBlob.
' The plot methods draw through DrawPatternLines. PlotSpecificPattern and PlotIndicatorPatterns do
' not call RunPatterns, so they use whatever parameter fields the last run left.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndicators110

'''	<summary>	
'''	CPatternTrendlines. 
'''	</summary>
Public Class CPatternTrendlines
    'This is the entry point for pattern indicators
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Trendlines", "TDL", "Least-squares trend lines through price pivots: breaks, reversals, lines still forming and lines expired without a break.")
        InitializeDisplaySettings(6, New String() {"Bearish Line", "Bullish Line", "Bearish Extension", "Bullish Extension", "Forming Line", "ATR Band"})
        ' The three arrays run in parallel, and their order must match enuPARMS, because
        ' RunPatterns reads mafParamValue by those enum indexes.
        InitializeParameters(15, New String() {"Pivot Terms", "Find Reversals", "Minimum Points", "Minimum Length", "Maximum Length", "Minimum Distance Between Points", "Maximum Distance Between Points", "Minimum Angle", "Maximum Angle", "Method", "Draw ATR Band", "ATR Multiplier", "Distance Limit", "Line Fit R2", "Patterns"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeEnum}, _
                             New Single() {CTrendline.enuPivotTerms.nAll, CTrendline.enuExtendStop.StopAtBreakOrBounce, 3, 10, 250, 2, 100, 0, 100000, enuMethod.enuMethodSearchForLines, 0, 1, 1.5, 0.9, enuPatterns.enuPatternsFormedAndFormingOnly})
        ' All fifteen parameters start editable, so NumUserParms returns 15 until an entry here is
        ' set to False.
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True, True, True, True, True, True, True}
        ' The indexes 0, 1, 9 and 14 are enuParmPivotTerm, enuParmFindReversals, enuParmMethod and
        ' enuParmPatterns, the four parameters declared with enum type above.
        InitializeParameterEnum(0, GetType(CTrendline.enuPivotTerms))
        InitializeParameterEnum(1, GetType(CTrendline.enuExtendStop))
        InitializeParameterEnum(9, GetType(enuMethod))
        InitializeParameterEnum(14, GetType(enuPatterns))
        ' The measurement names follow the order of enuMEAS, which DumpPattern uses to fill its
        ' fMeasure array.
        InitializeSystemMeasurements(6, New String() {"Pivot Term", "Break Type", "Slope", "Length", "Correlation Coefficient", "Number of Pivots"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

#Region " Description "
    'LINE TYPES
    'BREAK: A break is any line that is a supporting/resistance line of one slope
    '    that is broken by price where the price closes past the line by X percent.
    'REVERSAL: Same as a break except that after the break the price closes X percent
    '    back inside the line.
    'PATTERN DESCRIPTION
    'A top break is when the price closes above a downward trendline by x percent
    'A bottom break is when the price closes below an upward trendline by x percent
    'PARM 2 min number of points to make the line
    'notes on line rules:
    '1. new lines have to be the greatest length possible without crossing
    'over a previosly made line, so there will be no situations where a new
    'line length will be shortened by a previously made line.
    '2. new lines up to the first break have to be the greatest length possible,
    'but they do not have to have their end points set by points over or under
    'previous lines, they can cross lines that have ended a long time ago.
#End Region


    ''' <summary>
    ''' Doubles as the display slot for forming and expired lines and as the record floor: the Find
    ''' methods return Nothing unless the data has more than 4 records.
    ''' </summary>
    Private Const nFORMINGLINE As Integer = 4
    ''' <summary>
    ''' Display slot 5, the "ATR Band" entry of InitializeDisplaySettings, used for both band lines.
    ''' </summary>
    Private Const nATRBAND As Integer = 5
    Private Const dLSFITR As Double = 0.98   'r = .99
    ''' <summary>
    ''' Added to the slot from CTrendline.SignToData to move an extension from the plain line slots
    ''' 0 and 1 to the extension slots 2 and 3.
    ''' </summary>
    Private Const nEXTENSION As Integer = 2
    ''' <summary>
    ''' A line found already broken is kept only if the break lies at most 3 bars before the bar
    ''' where it was found. For example, found at 100 with the break at 97 is kept, but with the
    ''' break at 96 it is dropped.
    ''' </summary>
    Private Const nMAX_ALLOWABLE_BREAK_BEFORE_FOUND As Integer = 3

#Region " Class CBlob "
    ''' <summary>
    ''' Holds the per-pattern state that is packed into a result's blob bytes, so that a pattern can
    ''' be redrawn or re-extended later from its key records alone.
    ''' </summary>
    Public Class CBlob
        Public nDataSelection As CTrendline.enuDataSelection
        Public nPivotTerm As enuTerm
        Public bIsExtension As Boolean
        Public nLastTouch As Integer
        Public nIndexBreakRec As Integer
        Public bHasError As Boolean

        ''' <summary>
        ''' Packs 1 bit of data selection, 2 bits of pivot term, 1 extension bit, 11 bits of
        ''' last-touch offset from nFirstPivot, and a flag bit followed, when set, by an 11-bit
        ''' break offset. Offsets are relative, so DecodeBlob must be given the same start record as
        ''' nFirstPivot. On an offset that does not fit, it sets bHasError and returns Nothing.
        ''' </summary>
        Public Function EncodeBlob(ByVal oTLData As CTrendline.structData, ByVal nFirstPivot As Integer, ByVal nIndexBreakRec As Integer, ByVal nEndRec As Integer) As Byte()
            Dim sNativeInfo As String = String.Empty
            Try

                Dim nDiff As Integer = nLastTouch - nFirstPivot
                Dim oCoder As New CBitEncoder
                ' 2^11 - 1 = 2047 is the largest value an 11-bit field holds. For example, first
                ' pivot 100 with last touch 2200 gives 2100, which is too large.
                Dim nMAX_DIFF As Integer = CInt(2 ^ 11) - 1
                If nDiff > nMAX_DIFF OrElse nIndexBreakRec - nFirstPivot > nMAX_DIFF Then
                    bHasError = True
                    Return Nothing
                End If
                oCoder.OpenBitEncoder(4)
                oCoder.Encode(1, CInt(nDataSelection))
                oCoder.Encode(2, CInt(nPivotTerm))
                oCoder.Encode(1, bIsExtension)
                oCoder.Encode(11, nDiff)
                ' The break offset is written only when the break falls before the end record.
                ' Otherwise the decoder substitutes nEndRec, which saves 11 bits for lines whose
                ' break is the pattern's end.
                If nIndexBreakRec < nEndRec Then
                    'save the break rec if less than the end record
                    oCoder.Encode(1, True)
                    oCoder.Encode(11, nIndexBreakRec - nFirstPivot)
                Else
                    oCoder.Encode(1, False)
                End If

                Dim abByteCode As Byte() = oCoder.CloseBitEncoder
                ' bHasError is only ever OR-ed, never cleared. A blob object that failed once
                ' stays failed for every later encode on it, including DumpPattern's second encode
                ' on the same object.
                bHasError = bHasError Or oCoder.HasError

                Return abByteCode

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function


        ''' <summary>
        ''' Reads the fields back in the order EncodeBlob wrote them and adds nStartRec to each
        ''' offset. For example, start 500 with a stored offset of 40 gives nLastTouch 540. It
        ''' returns Nothing when either record lies outside 0 to nNumRec - 1.
        ''' </summary>
        Public Shared Function DecodeBlob(ByVal aByte() As Byte, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nNumRec As Integer) As CBlob
            Dim sNativeInfo As String = String.Empty
            Try

                Dim oCoder As New CBitEncoder
                Dim oBlob As New CBlob

                ' The range check runs before any bits are read, so a pattern whose dates no
                ' longer map into the data yields Nothing rather than a blob.
                If nStartRec < 0 Or nStartRec >= nNumRec OrElse nEndRec < 0 Or nEndRec >= nNumRec Then
                    Return Nothing
                End If

                oCoder.OpenBitDecoder(aByte)

                oBlob.nDataSelection = CType(oCoder.Decode(1, GetType(Integer)), CTrendline.enuDataSelection)
                oBlob.nPivotTerm = CType(oCoder.Decode(2, GetType(Integer)), enuTerm)
                oBlob.bIsExtension = CBool(oCoder.Decode(1, GetType(Boolean)))
                oBlob.nLastTouch = CInt(oCoder.Decode(11, GetType(Integer))) + nStartRec
                If CBool(oCoder.Decode(1, GetType(Boolean))) Then 'test to see if the break rec was saved
                    oBlob.nIndexBreakRec = CInt(oCoder.Decode(11, GetType(Integer))) + nStartRec
                Else
                    ' No break offset was stored, meaning the break coincided with the end record,
                    ' so the end record is used.
                    oBlob.nIndexBreakRec = nEndRec
                End If

                oCoder.CloseBitDecoder()

                ' A last touch past the final record, for example after the data has shrunk, marks
                ' the blob as failed, and the plot and rebuild paths skip or reset on it.
                oBlob.bHasError = oBlob.bHasError Or oCoder.HasError Or oBlob.nLastTouch >= nNumRec

                Return oBlob

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

    End Class

#End Region

#Region " Definitions "
    ''' <summary>
    ''' Indexes into mafParamValue. enuNumParameters equals 15, the count passed to
    ''' InitializeParameters.
    ''' </summary>
    Public Enum enuPARMS As Integer
        enuParmPivotTerm
        enuParmFindReversals
        enuParmMinPoints
        enuParmMinLength
        enuParmMaxLength
        enuParmMinDistPnts
        enuParmMaxDistPnts
        enuParmMinAngle
        enuParmMaxAngle
        enuParmMethod
        enuParmDrawATRBand
        enuParmATRMultiplier
        enuParmDistanceLimit
        enuParmR2
        enuParmPatterns
        enuNumParameters
    End Enum
    ''' <summary>
    ''' Slots of the measurement array built in DumpPattern. enuNumMeasurements, which is 6, sizes
    ''' that array.
    ''' </summary>
    Public Enum enuMEAS As Integer
        Pivot_Term
        Break_Type
        Slope
        Length
        Correlation_Coef
        Num_Pivots
        enuNumMeasurements
    End Enum

    ''' <summary>
    ''' The Method parameter. Values 2 and 3 are passed as plain integers to InitMinMaxData and
    ''' MMPivot, and 1 uses the reverse-fit pivot search.
    ''' </summary>
    Public Enum enuMethod As Integer
        enuMethodSearchForLines = 1
        enuMethodUseMediumMinMax = 2
        enuMethodUseLongMinMax = 3
    End Enum

    ''' <summary>
    ''' The Patterns parameter. RunPatterns converts its stored value through Integer into
    ''' modCommonPattern.enuPatterns, so only the numeric values carry over.
    ''' </summary>
    Public Enum enuPatterns As Integer
        enuPatternsFormedOnly = -1
        enuPatternsReturnAll = 0
        enuPatternsFormedAndFormingOnly = 1
    End Enum

#End Region

#Region " Private Data "
    ''' <summary>
    ''' These fields are refilled from the parameters at the start of every RunPatterns call and
    ''' read by the search, filter and draw methods that run after it.
    ''' </summary>
    Private mnPivotTerm As CTrendline.enuPivotTerms
    Private mnFindReversals As CTrendline.enuExtendStop
    Private mnMinPoints As Integer
    Private mbDrawATRBand As Boolean
    Private mnMethod As enuMethod
    Private mfDistanceLimit As Single
    Private mfLSFitR2 As Single
    Private mfATRMultiplier As Single
    Private mnPatternsToReturn As modCommonPattern.enuPatterns
    Public mabParmIsEditable() As Boolean
    Private mnNumUserEditable As Integer

#End Region

#Region " Indexers "
    ''' <summary>
    ''' Always reports True. FindPatterns accepts earlier results, which RunPatterns hands to
    ''' RebuildPatterns so that forming lines can be continued.
    ''' </summary>
    Public Overrides ReadOnly Property UsesPriorResults() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts the True entries of mabParmIsEditable. With the constructor's array that is 15.
    ''' </summary>
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Dim nCount As Integer
                For nIndex As Integer = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(nIndex) Then nCount += 1
                Next
                Return nCount

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' An index outside the array reports False instead of raising an error.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then Return False
                Return mabParmIsEditable(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region " Exposed Methods "
    ''' <summary>
    ''' Searches nStartRec to nEndRec, seeded with earlier results, and returns only the formed and
    ''' stored patterns. Forming lines rebuilt from atResults are re-extended first.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, _
            ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sNativeInfo As String = String.Empty
        Try

            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList

            ' Four or fewer records, for example a series of exactly 4 bars, produce no result at
            ' all.
            If oDP.NumRec <= nFORMINGLINE Then Return Nothing

            RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, _
                        slPatternData, slFormingData, Nothing)

            Return modCommonPattern.GetResults(slPatternData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs over the whole data set with no earlier results, so every line is searched from
    ''' scratch, and returns the pattern data rather than results.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sNativeInfo As String = String.Empty
        Try

            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList

            If oDP.NumRec <= nFORMINGLINE Then Return Nothing

            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, Nothing, Nothing, _
                        slPatternData, slFormingData, Nothing)

            Return modCommonPattern.GetData(slPatternData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as FindPatterns, but the lines are fitted to afInd instead of price, through the
    ''' indicator branch of RunPatterns.
    ''' </summary>
    Public Function FindIndicatorPatterns(ByVal oDP As CNSDPBase, _
     ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, _
     ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afInd As Single()) As TypePatternResult()
        Dim sNativeInfo As String = String.Empty
        Try

            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList

            If oDP.NumRec <= nFORMINGLINE Then Return Nothing

            RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, _
                        slPatternData, slFormingData, afInd)

            Return modCommonPattern.GetResults(slPatternData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs a full search, then draws every stored pattern from its in-memory CBlob, without
    ''' decoding, collecting all lines into one set before plotting.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, _
         ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList
            Dim oLines As New CMultiLines
            ' The drawing data are built separately from RunPatterns' copy and are passed only as
            ' read values to DrawPatternLines and ATRBands.
            Dim oData As New CTrendline.structData(oDP.ArrLow(), oDP.ArrHigh() _
                           , oDP.ArrClose(), oDP, False)
            Dim oBlob As CPatternTrendlines.CBlob
            Dim DE As DictionaryEntry
            Dim tPattern As modCommonPattern.structPatterns
            Dim aanData()() As Single

            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, oPlot, Nothing, _
                        slPatternData, slFormingData, Nothing)

            aanData = New Single()() {oDP.ArrLow(), oDP.ArrHigh()}

            For Each DE In slPatternData
                tPattern = DirectCast(DE.Value, modCommonPattern.structPatterns)
                oBlob = DirectCast(tPattern.oBlob, CPatternTrendlines.CBlob)

                DrawPatternLines(oBlob, tPattern.tKey.nStartRec, tPattern.tKey.nEndRec, tPattern.nDirection, tPattern.tKey.nType, oLines, oData, oIndicatorLib)
            Next

            ' Lines are plotted once at the end. Each line's color slot indexes the
            ' display-setting arrays manLineColor, manLineStyle and manLineWidth.
            oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws one stored result by decoding its blob against nStartRec, the same first record it
    ''' was encoded against. It draws nothing if decoding fails or flags an error.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, _
          ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
          ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oLines As New CMultiLines
            Dim oData As New CTrendline.structData(oDP.ArrLow(), oDP.ArrHigh(), oDP.ArrClose(), oDP, False)

            Dim oBlob As CPatternTrendlines.CBlob = CBlob.DecodeBlob(tResult.anBlobData, nStartRec, nEndRec, oDP.NumRec)
            If oBlob Is Nothing OrElse oBlob.bHasError = True Then Exit Sub

            DrawPatternLines(oBlob, nStartRec, nEndRec, tResult.nDirection, tResult.nType, oLines, oData, oIndicatorLib)
            oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Maps each result's dates back to records, decodes and draws it against the indicator values,
    ''' then plots on the price chart or on the indicator pane scaled by afMin and afMax.
    ''' </summary>
    Public Sub PlotIndicatorPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, _
         ByVal oPlot As CSystemPlotBase, ByVal atResults() As TypePatternResult, _
        ByVal afInd() As Single, ByVal afMin() As Single, ByVal afMax() As Single, ByVal bPriceChart As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nStartRec As Integer
            Dim nEndRec As Integer
            Dim oLines As New CMultiLines
            ' The indicator serves as both the low and the high series and there is no close
            ' series, mirroring how RunPatterns builds data for FindIndicatorPatterns.
            Dim oData As New CTrendline.structData(afInd, afInd, Nothing, oDP, True)
            Dim oBlob As CPatternTrendlines.CBlob
            Dim tResult As TypePatternResult

            For Each tResult In atResults

                nStartRec = oDP.FindRecordByDate(tResult.dStartDate)
                nEndRec = oDP.FindRecordByDate(tResult.dEndDate)

                ' A date not found in the data returns a negative record, and such a result is
                ' skipped.
                If nStartRec >= 0 AndAlso nEndRec >= 0 Then
                    oBlob = CBlob.DecodeBlob(tResult.anBlobData, nStartRec, nEndRec, oDP.NumRec)
                    If oBlob.bHasError = True Then Continue For

                    DrawPatternLines(oBlob, nStartRec, nEndRec, tResult.nDirection, tResult.nType, oLines, oData, oIndicatorLib)
                End If
            Next

            If bPriceChart Then
                oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)
            Else
                oLines.PlotFullMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot, afMin, afMax)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Draws a line from the pattern's start record through the value at its last touch, carried on
    ''' to the break record, plus an optional ATR band around it.
    ''' </summary>
    Private Sub DrawPatternLines(ByVal oBlob As CPatternTrendlines.CBlob, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
            ByVal nDirection As enuSignalSign, ByVal nType As enuPatternType, ByRef oLines As CMultiLines, _
            ByVal oData As CTrendline.structData, ByVal oIndicatorLib As CIndicatorLibBase)

        Dim dCoefA As Double
        Dim dCoefB As Double
        Dim fCorrelation As Single
        Dim fFirstValue As Single
        Dim fLastValue As Single
        Dim fBreakValue As Single
        Dim nColor As Short

        Dim nFirstRec As Integer = nStartRec
        fFirstValue = oData.ArrData(oBlob.nDataSelection)(nFirstRec)
        Dim nLastRec As Integer = oBlob.nLastTouch
        fLastValue = oData.ArrData(oBlob.nDataSelection)(nLastRec)
        ' The line runs through the data value at the start record and the value at the last
        ' touch. For example, 50 at bar 100 and 54 at bar 120 extend to 56 at a break on bar 130.
        CLeastSquares.PointSlope(nFirstRec, fFirstValue, nLastRec, fLastValue, dCoefA, dCoefB, fCorrelation)
        Dim nBreakRec As Integer = oBlob.nIndexBreakRec
        fBreakValue = CSng(CLeastSquares.Value(dCoefA, dCoefB, nBreakRec))

        ' Extensions go to slot 2 or 3, formed lines to the sign slot 0 or 1, and any other type,
        ' forming or expired, to slot 4.
        If oBlob.bIsExtension Then
            nColor = CShort(CTrendline.SignToData(nDirection) + nEXTENSION)
        ElseIf nType = enuPatternType.enuPatternFormed Then
            nColor = CShort(CTrendline.SignToData(nDirection))
        Else
            nColor = nFORMINGLINE
        End If

        oLines.AddNewLine(nFirstRec, fFirstValue, nBreakRec, fBreakValue, nColor, enuBoxStyle.enuBoxStyleNone, oData.oDP)

        ' mbDrawATRBand and mfATRMultiplier come from the last RunPatterns call, not from the
        ' result being drawn. ATRBands fills the two record and value arrays for the two band
        ' lines.
        If mbDrawATRBand Then
            Dim aafBandValues()() As Single
            Dim aanBandRecs(1)() As Integer
            ReDim aafBandValues(1)
            modCommonPattern.ATRBands(mfATRMultiplier, nStartRec, nEndRec, dCoefA, dCoefB, aanBandRecs(1), aafBandValues(1), aanBandRecs(0), aafBandValues(0), oData, oIndicatorLib)
            oLines.AddNewLine(aanBandRecs(1), aafBandValues(1), aanBandRecs(1).Length, nATRBAND, enuBoxStyle.enuBoxStyleNone)
            oLines.AddNewLine(aanBandRecs(0), aafBandValues(0), aanBandRecs(0).Length, nATRBAND, enuBoxStyle.enuBoxStyleNone)
        End If

    End Sub

    ''' <summary>
    ''' Splits the key into its parts and turns the type code into display text, followed by the
    ''' pivot part in brackets. An unknown type code is shown as it stands.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String

        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Dim sResult As String

                Dim sType As String
                Dim sBreakType As String
                Dim sSlope As String
                Dim sPivot As String

                modPatternUtils.ParseThePatternKey(sKey, sBreakType, sType, sSlope, sPivot)

                Select Case sType
                    Case "TALNERIA" : sResult = "Trend Line Break (" & sPivot & ")"
                    Case "TLR" : sResult = "Trend Line Reversal (" & sPivot & ")"
                    Case "TLF" : sResult = "Forming Line (" & sPivot & ")"
                    Case "EXP" : sResult = "Expired Line (" & sPivot & ")"
                    Case Else : sResult = sType & " (" & sPivot & ")"
                End Select

                Return sResult

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Return "Dummy Description"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Reports a single code, "All", rather than one code per line type.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty
        Try


            Dim asKeys(0) As String
            asKeys(0) = "All"
            Return asKeys

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Keys are used directly as codes.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Return sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, _
            ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
            ByVal nIndex As Integer) As Single()
        Dim sNativeInfo As String = String.Empty
        Try

            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#Region " Pattern Code "

    ''' <summary>
    ''' Sets the parameter fields, builds the trend-line data, reloads earlier results, then for
    ''' each pivot term selected in the bitmask runs the forming-line and new-line search. The two
    ''' lists are ByRef, so the caller sees them if they are replaced.
    ''' </summary>
    Private Sub RunPatterns(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
        ByVal oDP As CNSDPBase, _
        ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As IOTSystemPlot, _
        ByVal atResults() As TypePatternResult, ByRef slPatternData As SortedList, _
        ByRef slFormingData As SortedList, ByVal afInd As Single())

        mnPivotTerm = CType(CInt(mafParamValue(enuPARMS.enuParmPivotTerm)), CTrendline.enuPivotTerms)
        mnFindReversals = CType(CInt(mafParamValue(enuPARMS.enuParmFindReversals)), CTrendline.enuExtendStop)
        mnMinPoints = CInt(mafParamValue(enuPARMS.enuParmMinPoints))
        mnMethod = CType(CInt(mafParamValue(enuPARMS.enuParmMethod)), enuMethod)
        mbDrawATRBand = mafParamValue(enuPARMS.enuParmDrawATRBand) <> 0.0F
        mfATRMultiplier = mafParamValue(enuPARMS.enuParmATRMultiplier)
        mfDistanceLimit = mafParamValue(enuPARMS.enuParmDistanceLimit)
        mfLSFitR2 = mafParamValue(enuPARMS.enuParmR2)
        mnPatternsToReturn = CType(CInt(mafParamValue(enuPARMS.enuParmPatterns)), modCommonPattern.enuPatterns)

        ' Fewer than two points cannot define a line. The run ends with both lists still empty and
        ' no fields other than the parameters changed.
        If mnMinPoints < 2 Then Exit Sub

        Dim nPivotTermBit As Integer
        Dim nPivotTerm As enuTerm
        Dim oTLData As CTrendline.structData

        ' A Nothing afInd means price data: low, high and close. Otherwise the indicator is used
        ' as both the low and the high series.
        If afInd Is Nothing Then
            oTLData = New CTrendline.structData(oDP.ArrLow(), oDP.ArrHigh(), oDP.ArrClose(), oDP, False)
        Else
            oTLData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)
        End If

        ' Loads a 14-bar average true range. FindNewPatterns reads afATR for its distance filter,
        ' so this must precede the search.
        oTLData.InitAverageTrueRange(14, oIndicatorLib)

        ' The min-max arrays are needed only by MMPivot. The search method uses pivots directly.
        If mnMethod <> enuMethod.enuMethodSearchForLines Then
            oTLData.InitMinMaxData(CInt(mnMethod))
        End If

        ' Any error while rebuilding earlier results discards them all. The new empty lists make
        ' the later steps recompute every line from scratch.
        If RebuildPatterns(atResults, slPatternData, slFormingData, oTLData) Then
            atResults = Nothing
            slPatternData = New SortedList
            slFormingData = New SortedList
        End If

        ' Bit 1 pairs with enuTermShort, and the bit doubles as the term steps by one up to
        ' enuTermLong. For example, a pivot-term value of 3 selects the first two terms.
        nPivotTermBit = 1
        nPivotTerm = enuTerm.enuTermShort

        Do
            If CBool(CInt(mnPivotTerm) And nPivotTermBit) Then
                ' A term whose pivots cannot be initialized is skipped, and the loop continues
                ' with the next term.
                If oTLData.InitPivotPoints(nPivotTerm, oIndicatorLib) Then
                    PatternTrendlineBreaks(nStartRec, nEndRec, oTLData, slPatternData, slFormingData)
                End If
            End If
            nPivotTermBit <<= 1

            nPivotTerm = CType(nPivotTerm + 1, enuTerm)
        Loop While nPivotTerm <= enuTerm.enuTermLong

        slPatternData.TrimToSize()

    End Sub

    Private Sub PatternTrendlineBreaks(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
            ByVal oTLData As CTrendline.structData, _
            ByRef slPatternData As SortedList, ByRef slFormingData As SortedList)

        ' Forming lines are re-extended before the new search, so their outcomes enter
        ' slPatternData first and are not duplicated by DumpPattern's key check.
        ProcessFormingPatterns(oTLData, slPatternData, slFormingData)
        FindNewPatterns(oTLData, slPatternData, nStartRec, nEndRec)

    End Sub


    ''' <summary>
    ''' Rebuilds a CTrendline from each forming pattern of the current pivot term and extends it
    ''' with the current data. It may now break, bounce, expire or stay forming.
    ''' </summary>
    Private Sub ProcessFormingPatterns(ByVal oTLData As CTrendline.structData, _
            ByRef slPatternData As SortedList, _
            ByRef slFormingData As SortedList)

        Dim nIndex As Integer
        Dim tPattern As modCommonPattern.structPatterns
        Dim oBlob As CPatternTrendlines.CBlob

        ' One line object is reused for every pattern. Each pass sets the type, indexes, touching
        ' pivots and coefficients it needs before ExtendLine.
        Dim oTL As New CTrendline(mfLSFitR2, mnMinPoints)
        ' Walks backwards so that RemoveAt does not shift entries not yet visited.
        For nIndex = slFormingData.Count - 1 To 0 Step -1
            tPattern = DirectCast(slFormingData.GetByIndex(nIndex), modCommonPattern.structPatterns)
            oBlob = DirectCast(tPattern.oBlob, CPatternTrendlines.CBlob)

            If oBlob.nPivotTerm = oTLData.nPivotTerm Then
                'remove old pattern and make it a new line
                slFormingData.RemoveAt(nIndex)

                ' Patterns whose key records failed to map to the data, leaving them negative, are
                ' dropped without being re-extended.
                If tPattern.tKey.nStartRec >= 0 AndAlso tPattern.tKey.nEndRec >= 0 Then
                    oTL.Type = enuPatternType.enuPatternForming
                    oTL.DataSelection = oBlob.nDataSelection
                    oTL.StepDir = 1
                    oTL.IndexFoundAt = tPattern.nFormRec
                    oTL.IndexFirstData = tPattern.tKey.nStartRec
                    oTL.IndexFirstFound = tPattern.tKey.nStartRec
                    oTL.IndexLastData = tPattern.tKey.nEndRec - 1 'the last point before the break
                    oTL.IndexLastFound = oBlob.nLastTouch
                    oTL.SetTouchingPivots(New Integer() {oTL.IndexFirstFound, oTL.IndexLastFound})
                    ' The line is refitted through just the two stored points, the first found
                    ' record and the last touch, because only those survive in the key and blob.
                    CLeastSquares.PointSlope(oTL.IndexFirstFound, oTLData.ArrData(oTL.DataSelection)(oTL.IndexFirstFound), oTL.IndexLastFound, oTLData.ArrData(oTL.DataSelection)(oTL.IndexLastFound), oTL.CoefA, oTL.CoefB, oTL.CorrelationCoef)
                    ExtendLine(oTL, slPatternData, oTLData)
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Walks the pivots from nStartRec onward. For each one it fits a line back through earlier
    ''' pivots, trims it and extends it to its first break. Lines that pass the R2 and ATR filters
    ''' are then either recorded at once, when already broken, or carried on by ExtendLine.
    ''' </summary>
    Private Sub FindNewPatterns(ByVal oTLData As CTrendline.structData, _
            ByRef slPatternData As SortedList, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim nFirstDataRec As Integer
        Dim nDataSelection As CTrendline.enuDataSelection = Nothing
        Dim nFoundPivot As Integer = -1
        Dim fATR As Single
        Dim fTL As Single
        Dim fPar As Single

        Dim oTL As New CTrendline(mfLSFitR2, mnMinPoints)

        oTL.StepDir = 1
        nFirstDataRec = nStartRec

        ' GetNextPivot supplies each pivot's data selection, pivot record and bar through the
        ' variables passed in, and returns False when none remain.
        While CTrendline.GetNextPivot(oTLData, nDataSelection, nFoundPivot, nFirstDataRec)
            ' The search needs the global process object. Without it the method leaves at once,
            ' and a cancel request ends the loop at the next pivot.
            If goProcess Is Nothing Then Exit Sub
            goProcess.DoEvents(False)
            If goProcess.ProcessIsCanceled Then Exit While

            oTL.DataSelection = nDataSelection
            oTL.IndexFoundAt = nFirstDataRec
            Select Case mnMethod
                Case enuMethod.enuMethodSearchForLines
                    oTL.ReverseFitPivots(CTrendline.enuStopCondition.AllowOneSkippedPivot, nFirstDataRec, oTLData, False)
                Case enuMethod.enuMethodUseLongMinMax, enuMethod.enuMethodUseMediumMinMax
                    oTL.MMPivot(CInt(mnMethod), nFoundPivot, nFirstDataRec, oTLData)
                ' An unrecognized method ends the whole search rather than skipping one pivot.
                Case Else : Exit Sub
            End Select
            If oTL.IsRightSlope Then
                'see that all pivots in push nFORMINGLINE bar line are the reversal pivots
                'when in reverse fit seach mode different pattern key fragments
                'may be produced than on scale down.
                'But to use ReverseFitPivots in this pattern we need to check for this
                oTL.IndexLastData = oTL.IndexLastFound
                oTL.ReduceDataNBars(oTLData)
                If oTL.IsRightSlope Then
                    oTL.IndexFoundAt = oTL.IndexLastFound
                    oTL.IndexLastSearchBar = nFirstDataRec
                    ' The search window ends at the current bar and extension stops at the first
                    ' break, so this tests only whether the line has already failed.
                    oTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, CTrendline.enuExtendStop.StopAtBreak, oTLData)
                    oTL.IndexFoundAt = nFirstDataRec
                    'this test uses the line that starts at the bar with the pivot of interest
                    'as opposed to the formation of the line to establish a basis for finding
                    'pivots in filters.
                    fTL = CSng(oTL(nFoundPivot))
                    ' The line must pass within ATR times the multiplier of the pivot's own value.
                    ' For example, a pivot at 100 with ATR 2 and multiplier 1 needs the line
                    ' between 98 and 102.
                    fATR = oTLData.afATR(nFoundPivot) * mfATRMultiplier
                    fPar = oTLData.ArrData(oTL.DataSelection)(nFoundPivot)
                    If oTL.PassedR2 AndAlso fPar - fATR <= fTL AndAlso fTL <= fPar + fATR Then
                        If oTL.FoundBreak Then
                            'and then there's this break 
                            If nFirstDataRec - oTL.IndexBreakBounce <= nMAX_ALLOWABLE_BREAK_BEFORE_FOUND Then
                                DumpPattern(oTL, oTLData, slPatternData)
                            End If
                        Else
                            ExtendLine(oTL, slPatternData, oTLData)
                        End If
                    End If
                End If
            End If
        End While

    End Sub


    ''' <summary>
    ''' Repeats extension while the line keeps bouncing. Each pass records any expired line and the
    ''' line itself, and after a reversal it restarts from the bounce bar to find the next break.
    ''' </summary>
    Private Sub ExtendLine(ByRef oTL As CTrendline, ByRef slPatternData As SortedList, _
            ByVal oTLData As CTrendline.structData)

        Do
            ' Caps how far this pass may search, so a line that runs too long without a break is
            ' reported as expired.
            oTL.IndexLastSearchBar = MaxLengthTillExpiration(oTL, oTLData)

            oTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, mnFindReversals, oTLData)
            'dump expired line
            If oTL.ExpiredLine IsNot Nothing Then
                DumpPattern(oTL.ExpiredLine, oTLData, slPatternData)
            End If
            DumpPattern(oTL, oTLData, slPatternData)
            If oTL.FoundBounce Then
                'find the next break if this is a reversal
                oTL.IndexFoundAt = oTL.IndexBreakBounce
            End If
        Loop While oTL.FoundBounce

    End Sub

    ''' <summary>
    ''' Builds a key from the first found record, the later of the found and break records, and the
    ''' type; a key already stored ends the call. It names and measures the line, and may first
    ''' store a boundary-expired copy. Then it encodes the blob and stores the pattern if the gap
    ''' and slope filters pass.
    ''' </summary>
    Private Sub DumpPattern(ByVal oTL As CTrendline, ByVal oTLData As CTrendline.structData, _
            ByRef slPatternData As SortedList)

        Dim nIndex As Integer
        Dim nMaxDistance As Integer
        Dim nMinDistance As Integer
        Dim abBlob() As Byte
        Dim fMeasure() As Single
        Dim nIndexBreakRec As Integer
        Dim bBoundExpire As Boolean
        Dim bSlopeOK As Boolean
        Dim nDirection As enuSignalSign
        Dim nSlopeSign As enuTerm

        Dim oBlob As New CPatternTrendlines.CBlob

        ' 2000 is a starting value that any real gap below it replaces.
        nMinDistance = 2000
        nMaxDistance = 0
        ReDim fMeasure(enuMEAS.enuNumMeasurements - 1)
        Dim sKey As String
        Dim sName As String
        Dim sSlopeSign As String
        Dim sNumPivots As String
        Dim tKey As modCommonPattern.structPatternKey
        tKey.nStartRec = oTL.IndexFirstFound
        tKey.nEndRec = Math.Max(oTL.IndexFoundAt, oTL.IndexBreakBounce)
        tKey.nType = oTL.Type
        If slPatternData.Contains(tKey) Then Return

        sName = Nothing
        If oTL.Type = enuPatternType.enuPatternFormed Then
            ' A bounce is stored as "TLR" with the direction opposite to the data sign, and a
            ' plain break as "TALNERIA" with the data sign.
            If oTL.FoundBounce Then
                sName = "TLR"
                nDirection = CType(-oTL.DataSign, enuSignalSign)
                ' True when the break comes more than one bar after the found bar. For example,
                ' found at 100 with the break at 103 qualifies, but with the break at 101 it does
                ' not.
                If oTL.IndexFoundAt < oTL.IndexBreakBounce - 1 Then
                    bBoundExpire = True
                End If
                fMeasure(enuMEAS.Break_Type) = -1
            ElseIf oTL.FoundBreak Then
                If mnFindReversals = CTrendline.enuExtendStop.StopAtBounce Then
                    'reversals not wanted
                    Return
                End If

                sName = "TALNERIA"
                nDirection = CType(oTL.DataSign, enuSignalSign)
                If oTL.IndexFoundAt < oTL.IndexBreakBounce - 1 Then
                    bBoundExpire = True
                End If
                fMeasure(enuMEAS.Break_Type) = 1
            End If
        ElseIf oTL.Type = enuPatternType.enuPatternExpired Then
            sName = "EXP"
            nDirection = CType(0, enuSignalSign)
        Else
            sName = "TLF"
            nDirection = CType(0, enuSignalSign)
            ' A forming line has no break, so its end is set to the last record. Its key end then
            ' becomes that record, and the blob stores no break offset.
            oTL.IndexBreakBounce = oTLData.NumRec - 1
        End If

        sSlopeSign = modCommonPattern.LineSlopeWithSign(oTL.CoefB)
        ' The pivot count part of the key is capped, so 5 or more pivots all become "5+".
        sNumPivots = CStr(IIf(oTL.NumPivots >= 5, "5+", oTL.NumPivots))

        nSlopeSign = modCommonPattern.TermAsPivotTerm(oTLData.nPivotTerm)

        fMeasure(enuMEAS.Correlation_Coef) = oTL.CorrelationCoef
        fMeasure(enuMEAS.Pivot_Term) = CInt(oTLData.nPivotTerm)
        fMeasure(enuMEAS.Num_Pivots) = oTL.NumPivots
        'measurement 1 is the break measurement that is assigned above
        fMeasure(enuMEAS.Slope) = CSng(modCommonPattern.LineSlopeInDegrees(oTL.CoefB))
        fMeasure(enuMEAS.Length) = oTL.LengthFromFirstFound

        oBlob.nDataSelection = oTL.DataSelection
        oBlob.nPivotTerm = oTLData.nPivotTerm
        oBlob.nLastTouch = oTL.IndexLastFound
        oBlob.bIsExtension = False

        ' Gaps between consecutive touching pivots. After the loop nIndex equals MinPoints, so the
        ' next two lines add the gap from the last counted pivot to the break. For example, pivots
        ' at 10, 20 and 35 with the break at 50 give gaps of 10, 15 and 15.
        For nIndex = 1 To oTL.MinPoints - 1
            nMaxDistance = Math.Max(nMaxDistance, oTL.TouchingPivots(nIndex) - oTL.TouchingPivots(nIndex - 1))
            nMinDistance = Math.Min(nMinDistance, oTL.TouchingPivots(nIndex) - oTL.TouchingPivots(nIndex - 1))
        Next
        'special handling to get the last pivot length from the breadk/expire compared to the previous last touch
        nMaxDistance = Math.Max(nMaxDistance, oTL.IndexBreakBounce - oTL.TouchingPivots(nIndex - 1))
        nMinDistance = Math.Min(nMinDistance, oTL.IndexBreakBounce - oTL.TouchingPivots(nIndex - 1))

        ' Stores an extra "EXP" pattern ending one bar earlier, for the line as it stood before
        ' the break. It then moves IndexFoundAt past it and restores the key end. For example, an
        ' end of 103 stores an EXP ending at 102, and IndexFoundAt becomes 103.
        If bBoundExpire Then
            'dump a boundary expire
            nIndexBreakRec = oTL.IndexBreakBounce
            tKey.nEndRec -= 1
            If slPatternData.Contains(tKey) = False Then
                Dim sType As String
                sType = "EXP"
                sKey = MakePatternKey(nSlopeSign, sType, sSlopeSign, sNumPivots)
                oBlob.nIndexBreakRec = Math.Min(oTL.IndexBreakBounce, tKey.nEndRec)
                abBlob = oBlob.EncodeBlob(oTLData, oTL.IndexFirstFound, oBlob.nIndexBreakRec, tKey.nEndRec)
                bSlopeOK = SlopeTest(tKey, oBlob, oTLData)
                ' Keeps the pattern only if encoding succeeded, the smallest gap is at least the
                ' minimum distance, the largest is at most the maximum distance, and the slope is
                ' within the angle range.
                If oBlob.bHasError = False And nMinDistance >= ParameterValue(enuPARMS.enuParmMinDistPnts) _
                        And nMaxDistance <= ParameterValue(enuPARMS.enuParmMaxDistPnts) _
                        And bSlopeOK Then
                    AddNewPattern(nSlopeSign, sType, sSlopeSign, sNumPivots, sKey, PatternDescription(sKey), _
                                  Me.msName, tKey.nStartRec, oTL.IndexFoundAt, tKey.nEndRec, _
                                  enuPatternType.enuPatternExpired, CType(0, enuSignalSign), oBlob, abBlob, slPatternData, _
                                  oTLData.oDP, fMeasure, mnPatternsToReturn, nMinDistance, nMaxDistance)
                End If
                oBlob.nIndexBreakRec = nIndexBreakRec
                oTL.IndexFoundAt = tKey.nEndRec + 1
            End If
            tKey.nEndRec += 1
        Else
            oBlob.nIndexBreakRec = oTL.IndexBreakBounce
        End If

        sKey = MakePatternKey(nSlopeSign, sName, sSlopeSign, sNumPivots)
        ' Stores a break offset only when the break record precedes the key end, that is, when the
        ' found bar came later than the break.
        abBlob = oBlob.EncodeBlob(oTLData, oTL.IndexFirstFound, oTL.IndexBreakBounce, tKey.nEndRec)

        bSlopeOK = SlopeTest(tKey, oBlob, oTLData)

        If oBlob.bHasError = False And nMinDistance >= ParameterValue(enuPARMS.enuParmMinDistPnts) _
            And nMaxDistance <= ParameterValue(enuPARMS.enuParmMaxDistPnts) _
            And bSlopeOK Then
                AddNewPattern(nSlopeSign, sName, sSlopeSign, sNumPivots, sKey, PatternDescription(sKey), _
                             Me.msName, tKey.nStartRec, oTL.IndexFoundAt, tKey.nEndRec, _
                             oTL.Type, nDirection, oBlob, abBlob, slPatternData, _
                             oTLData.oDP, fMeasure, mnPatternsToReturn, nMinDistance, nMaxDistance)
        End If

    End Sub


    ''' <summary>
    ''' Slope per bar from the value at the key start to the value at the last touch, normalized by
    ''' NormalizedSlope and checked in absolute value against the angle limits. For example, 50 at
    ''' bar 100 and 54 at bar 120 give 0.2 before normalization.
    ''' </summary>
    Private Function SlopeTest(ByVal tKey As modCommonPattern.structPatternKey, ByVal oBlob As CPatternTrendlines.CBlob, ByVal oTLData As CTrendline.structData) As Boolean
        Dim nFirstDataRec As Integer
        Dim nLastDataRec As Integer
        Dim fFirstPriceValue As Single
        Dim fLastPriceValue As Single
        Dim fSlope As Single

        nFirstDataRec = tKey.nStartRec
        fFirstPriceValue = oTLData.ArrData(oBlob.nDataSelection)(nFirstDataRec)

        nLastDataRec = oBlob.nLastTouch
        fLastPriceValue = oTLData.ArrData(oBlob.nDataSelection)(nLastDataRec)

        fSlope = (fLastPriceValue - fFirstPriceValue) / (nLastDataRec - nFirstDataRec)

        fSlope = modCommonPattern.NormalizedSlope(oTLData, fSlope)

        Return Math.Abs(fSlope) >= ParameterValue(enuPARMS.enuParmMinAngle) And Math.Abs(fSlope) <= ParameterValue(enuPARMS.enuParmMaxAngle)

    End Function

    ''' <summary>
    ''' Search limit = first found record + line length × distance limit, capped at the last record.
    ''' For example, 200 + 40 × 1.5 = 260, or 299 if there are only 300 records.
    ''' </summary>
    Private Function MaxLengthTillExpiration(ByVal oTL As CTrendline, ByVal oTLData As CTrendline.structData) As Integer

        Return Math.Min(oTL.IndexFirstFound + CInt(oTL.LengthFirstFoundFoundAt * mfDistanceLimit), oTLData.NumRec - 1)

    End Function

    ''' <summary>
    ''' Reloads earlier results into the two lists, with forming ones in slFormingData and all
    ''' others in slPatternData, skipping duplicate keys. It returns True if any key rebuild or blob
    ''' decode reported an error, which makes RunPatterns start over.
    ''' </summary>
    Private Function RebuildPatterns(ByVal atResults() As TypePatternResult, _
            ByRef slPatternData As SortedList, _
            ByRef slFormingData As SortedList, ByVal oData As CTrendline.structData) As Boolean

        If atResults Is Nothing Then Return False

        Dim nIndex As Integer
        Dim bHasError As Boolean
        Dim tPattern As modCommonPattern.structPatterns

        For nIndex = 0 To atResults.Length - 1
            ' One structure is reused for every result, and a True return from RebuildPattern
            ' counts as an error.
            bHasError = bHasError Or tPattern.RebuildPattern(atResults(nIndex), oData.oDP)

            tPattern.oBlob = CPatternTrendlines.CBlob.DecodeBlob(atResults(nIndex).anBlobData, tPattern.tKey.nStartRec, tPattern.tKey.nEndRec, oData.NumRec)
            ' A blob that decodes to Nothing is left out without counting as an error.
            If tPattern.oBlob IsNot Nothing Then
                bHasError = bHasError Or (DirectCast(tPattern.oBlob, CPatternTrendlines.CBlob)).bHasError

                If tPattern.tKey.nType = enuPatternType.enuPatternForming Then
                    If slFormingData.Contains(tPattern.tKey) = False Then
                        slFormingData.Add(tPattern.tKey, tPattern)
                    End If
                Else
                    If slPatternData.Contains(tPattern.tKey) = False Then
                        slPatternData.Add(tPattern.tKey, tPattern)
                    End If
                End If
            End If
        Next

        'if points have moved then force a recalc of all results
        Return bHasError

    End Function

#End Region


End Class
