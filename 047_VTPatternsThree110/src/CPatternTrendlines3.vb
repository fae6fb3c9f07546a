' Detects trend lines over price lows and highs, or over a single indicator series, stores each as
' a keyed pattern, and plots them. Every public find or plot-all entry point calls RunPatterns,
' which loads the parameters into the member fields, builds the trend-line data, and can reload
' earlier results into a sorted list of finished patterns and one of forming lines. For each
' enabled pivot term it first re-extends the stored forming lines and then searches the pivots for
' new lines, and both paths go through ExtendLine and DumpPattern. DumpPattern packs each line's
' touch and break records into a CBlob bit string, relative to the line's first pivot, and adds
' the pattern. The plot methods decode that blob back into record indices for DrawPatternLines,
' which reads the ATR band setting and multiplier from the member fields that RunPatterns last
' set.
Option Strict Off
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsThree110.modPatternUtils
Imports VTPatternsThree110.modCommonPattern
Public Class CPatternTrendlines3
    Inherits CPatternBase

    ''' <summary>
    ''' Sets up the description, the six display slots, the fifteen parameters with their defaults,
    ''' and the six measurement names. The parameter arrays are in the same order as enuPARMS, so
    ''' each default lines up with the enum member that RunPatterns reads it through.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Trendlines", "TDL3", "Least-squares trend lines through price pivots: breaks, reversals, lines still forming and lines expired without a break.")
        ' The order of these display slots matters: DrawPatternLines indexes the colour, style and
        ' width arrays by position, with slot 4 for forming lines (nFORMINGLINE) and slot 5 for
        ' the ATR band (nATRBAND).
        InitializeDisplaySettings(6, New String() {"Bearish Line", "Bullish Line", "Bearish Extension", "Bullish Extension", "Forming Line", "ATR Band"})
        InitializeParameters(15, New String() {"Pivot Terms", "Find Reversals", "Minimum Points", "Minimum Length", "Maximum Length", "Minimum Distance Between Points", "Maximum Distance Between Points", "Minimum Angle", "Maximum Angle", "Method", "Draw ATR Band", "ATR Multiplier", "Distance Limit", "Line Fit R2", "Patterns"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeEnum}, _
                             New Single() {CTrendline.enuPivotTerms.nAll, CTrendline.enuExtendStop.StopAtBreakOrBounce, 3, 10, 250, 2, 100, 0, 100000, enuMethod.enuMethodSearchForLines, 0, 1, 1.5, 0.9, modCommonPattern.enuPatterns.enuPatternsFormedAndFormingOnly})
        ' Every parameter is marked editable, so with this array NumUserParms returns 15.
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True, True, True, True, True, True, True}
        ' Only parameters 0, 1, 9 and 14 are enums, matching the enuParamTypeEnum entries in the
        ' type array above.
        InitializeParameterEnum(0, GetType(CTrendline.enuPivotTerms))
        InitializeParameterEnum(1, GetType(CTrendline.enuExtendStop))
        InitializeParameterEnum(9, GetType(enuMethod))
        InitializeParameterEnum(14, GetType(modCommonPattern.enuPatterns))
        InitializeSystemMeasurements(6, New String() {"Pivot Term", "Break Type", "Slope", "Length", "Correlation Coefficient", "Number of Pivots"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

#Region "Support Types"

    ''' <summary>
    ''' These values are positions in the parameter arrays and must stay in the constructor's order,
    ''' because RunPatterns and DumpPattern read mafParamValue and ParameterValue by them.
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
    ''' Method 1 fits lines by searching back over pivots in FindNewPatterns. Methods 2 and 3 first
    ''' have RunPatterns prepare min/max data and then use MMPivot.
    ''' </summary>
    Public Enum enuMethod As Integer
        enuMethodSearchForLines = 1
        enuMethodUseMediumMinMax = 2
        enuMethodUseLongMinMax = 3
    End Enum
    ''' <summary>
    ''' These are indexes into the six-element afExtendedMeas array that DumpPattern fills for each
    ''' pattern.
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
    ''' Holds the compact per-pattern state needed to redraw a line: which series it sits on, its
    ''' pivot term, the record of its last touching pivot, and its break record. nLastTouch and
    ''' nIndexBreakRec are absolute record indices in memory but are stored relative to the first
    ''' pivot when encoded.
    ''' </summary>
    Public Class CBlob
        Public nDataSelection As CTrendline.enuDataSelection
        Public nPivotTerm As enuTerm
        Public bIsExtension As Boolean
        Public nLastTouch As Integer
        Public nIndexBreakRec As Integer
        Public bHasError As Boolean

        ''' <summary>
        ''' Packs the blob into bits: 1 bit for the data selection, 2 for the pivot term, 1 for the
        ''' extension flag, 11 for the line length, then a 1-bit break flag and, when it is set, 11
        ''' bits for the break offset. That is 16 or 27 bits in all. For example, with the first
        ''' pivot at 100, the last touch at 400 and a break at 450 before nEndRec 460, it stores
        ''' 300, True, 350.
        ''' </summary>
        Public Function EncodeBlob(ByVal oTLData As CTrendline.structData,
                                   ByVal nFirstPivot As Integer,
                                   ByVal nIndexBreakRec As Integer,
                                   ByVal nEndRec As Integer) As Byte()

            Dim sNativeInfo As String = String.Empty
            Dim aBlob() As Byte
            Dim nMaxNumBars As Integer
            Dim oEncoder As CBitEncoder
            Dim nLineLen As Integer

            Try

                'nLastTouch-nFirstPivot = nLineLen:
                'nIndexBreakRec-nFirstPivot = nRelativeBreakRec.
                ' This value must be less than 2048.

                nLineLen = nLastTouch - nFirstPivot
                oEncoder = New CBitEncoder

                ' 11 bits hold at most 2047, so a line longer than 2047 bars, or a break more than
                ' 2047 bars after the first pivot, sets bHasError and yields no blob. DumpPattern
                ' then skips the pattern.
                nMaxNumBars = 2 ^ 11 - 1
                If nLineLen > nMaxNumBars OrElse nIndexBreakRec - nFirstPivot > nMaxNumBars Then
                    bHasError = True
                    Return Nothing
                End If

                oEncoder.OpenBitEncoder(4)

                oEncoder.Encode(1, nDataSelection)
                oEncoder.Encode(2, nPivotTerm)
                oEncoder.Encode(1, bIsExtension)
                oEncoder.Encode(11, nLineLen)              'nLastTouch - nFirstPivot.
                ' A break at or past nEndRec is not stored. DecodeBlob then takes nEndRec as the
                ' break record, so the line is drawn to the pattern's end.
                If nIndexBreakRec < nEndRec Then
                    oEncoder.Encode(1, True)
                    oEncoder.Encode(11, nIndexBreakRec - nFirstPivot)
                Else
                    oEncoder.Encode(1, False)
                End If

                ' Encoder errors are ORed in so that a bad encode is caught by DumpPattern's
                ' bHasError test before AddNewPattern.
                aBlob = oEncoder.CloseBitEncoder
                bHasError = bHasError Or oEncoder.HasError
                Return aBlob

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function
        ''' <summary>
        ''' Reverses EncodeBlob, reading the fields in the same order and widths. Offsets are added
        ''' back to nStartRec, so the caller must pass the same record that was used as nFirstPivot
        ''' when encoding, which is the pattern key's start.
        ''' </summary>
        Public Shared Function DecodeBlob(ByVal aByte() As Byte,
                                    ByVal nStartRec As Integer,
                                    ByVal nEndRec As Integer,
                                    ByVal nNumRec As Integer) As CBlob

            Dim sNativeInfo As String = String.Empty

            Try
                Dim oDecoder As New CBitEncoder
                Dim oBlob As New CBlob

                ' Returns Nothing when either record lies outside 0 to nNumRec - 1. Every caller
                ' treats Nothing as a pattern to skip.
                If nStartRec < 0 Or nStartRec >= nNumRec OrElse nEndRec < 0 Or nEndRec >= nNumRec Then
                    Return Nothing
                End If

                oDecoder.OpenBitDecoder(aByte)

                oBlob.nDataSelection = CInt(oDecoder.Decode(1, GetType(Integer)))
                oBlob.nPivotTerm = CInt(oDecoder.Decode(2, GetType(Integer)))
                oBlob.bIsExtension = CBool(oDecoder.Decode(1, GetType(Boolean)))
                ' For example, a stored length of 300 with nStartRec 100 gives nLastTouch 400.
                oBlob.nLastTouch = CInt(oDecoder.Decode(11, GetType(Integer))) + nStartRec
                If CBool(oDecoder.Decode(1, GetType(Boolean))) Then
                    oBlob.nIndexBreakRec = CInt(oDecoder.Decode(11, GetType(Integer))) + nStartRec
                Else
                    oBlob.nIndexBreakRec = nEndRec
                End If
                oDecoder.CloseBitDecoder()

                ' A last touch past the end of the data is flagged as an error, so
                ' DrawPatternLines never indexes beyond the series.
                oBlob.bHasError = oBlob.bHasError Or oDecoder.HasError Or oBlob.nLastTouch >= nNumRec

                Return oBlob
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

            ' Reached only after a logged exception, so a failed decode also comes back as
            ' Nothing.
            Return Nothing
        End Function

    End Class
#End Region
#Region "Member Parameters"
    Public mabParmIsEditable() As Boolean          'Used to determine if parameter is editable.
    Private mnNumUserEditable As Integer           '# of user editable parameters in the array.

    ''' <summary>
    ''' These fields are reloaded from mafParamValue at the start of every RunPatterns call.
    ''' DumpPattern, ExtendLine and DrawPatternLines read them, so each plot path depends on an
    ''' earlier RunPatterns call.
    ''' </summary>
    Private mnPivotTerm As CTrendline.enuPivotTerms
    Private mnFindReversals As CTrendline.enuExtendStop
    Private mnMinPoints As Integer
    Private mbDrawATRBand As Boolean
    Private mnMethod As enuMethod
    Private mfDistanceLimit As Single
    Private mfLSFitR2 As Single
    Private mfATRMultiplier As Single
    Private mnPatternsToReturn As enuPatterns

#End Region
#Region "Constants"
    ''' <summary>
    ''' 4 is also the display slot of "Forming Line". The find methods use the same constant as a
    ''' minimum data size, returning Nothing unless there are at least 5 records.
    ''' </summary>
    Private Const nFORMINGLINE As Integer = 4
    Private Const nATRBAND As Integer = 5
    Private Const dLSFITR As Double = 0.98
    Private Const nEXTENSION As Integer = 2
    ''' <summary>
    ''' A line found by the search is dropped when its break lies more than this many bars before
    ''' the pivot that triggered the search.
    ''' </summary>
    Private Const nMAX_ALLOWABLE_BREAK_BEFORE_FOUND As Integer = 3
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returning True makes FindPatterns and FindIndicatorPatterns pass earlier results to
    ''' RunPatterns, which rebuilds them through RebuildPatterns.
    ''' </summary>
    Public Overrides ReadOnly Property UsesPriorResults() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return True
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Counts the True entries of mabParmIsEditable, rather than returning the unused
    ''' mnNumUserEditable.
    ''' </summary>
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Dim nIndex As Integer
            Dim nCount As Integer

            Try
                For nIndex = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(nIndex) Then
                        nCount = nCount + 1
                    End If
                Next nIndex
                Return nCount
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Hides expired (EXP) and forming (TLF) sub-patterns and shows every other code. The test
    ''' upper-cases the code, so it ignores case, unlike PatternDescriptionFromCode.
    ''' </summary>
    Default Public Overrides ReadOnly Property SubPatternVisible(ByVal sCode As String) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return Not (sCode.ToUpper.StartsWith("EXP") Or sCode.ToUpper.StartsWith("TLF"))
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' An index outside the array returns False instead of throwing.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    Return False
                End If
                Return mabParmIsEditable(nIndex)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return True
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Finds patterns between nStartRec and nEndRec on price data, starting from atResults when
    ''' there are any. Each returned result gets bCPRM3 set to True.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase,
                                           ByVal oIndicatorLib As CIndicatorLibBase,
                                           ByVal atResults() As CPatternBase.TypePatternResult,
                                           ByVal nStartRec As Integer,
                                           ByVal nEndRec As Integer) As CPatternBase.TypePatternResult()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim tResults() As CPatternBase.TypePatternResult
            Dim nIndex As Integer
            Dim lstPatternData As New SortedList
            Dim lstFormingData As New SortedList

            ' With 4 or fewer records there is nothing to fit, so the method returns Nothing
            ' before any parameters are loaded.
            If oDP.NumRec <= nFORMINGLINE Then
                Return Nothing
            End If

            ' No plot object and no indicator series are passed, so RunPatterns builds its data
            ' from the price low, high and close arrays.
            RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, lstPatternData, lstFormingData, Nothing)

            tResults = GetResults(lstPatternData)

            'Set bCPRM3 to True for trend line patterns.
            If tResults IsNot Nothing Then
                For nIndex = 0 To tResults.Length - 1
                    tResults(nIndex).bCPRM3 = True
                Next nIndex
            End If

            Return tResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Scans the whole data range from scratch, because no earlier results are passed, and returns
    ''' pattern data built from the finished-pattern list.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase,
                                              ByVal oIndicatorLib As CIndicatorLibBase) As CPatternBase.TypePatternData()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim atPatternData() As CPatternBase.TypePatternData
            Dim slHeaderData As New SortedList
            Dim slFormingData As New SortedList

            If oDP.NumRec <= nFORMINGLINE Then
                Return Nothing
            End If

            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, Nothing, Nothing, slHeaderData, slFormingData, Nothing)

            atPatternData = GetData(slHeaderData)

            FindAllPatterns = atPatternData
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Does the same as FindPatterns, but passing afInd makes RunPatterns use that indicator series
    ''' in place of both the lows and the highs. The bCPRM3 flag is not set on these results.
    ''' </summary>
    Public Function FindIndicatorPatterns(ByVal oDP As CNSDPBase,
                                          ByVal oIndicatorLib As CIndicatorLibBase,
                                          ByVal atResults() As CPatternBase.TypePatternResult,
                                          ByVal nStartRec As Integer,
                                          ByVal nEndRec As Integer,
                                          ByVal afInd() As Single) As CPatternBase.TypePatternResult()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim tResults() As CPatternBase.TypePatternResult
            Dim lstPatternData As New SortedList
            Dim lstFormingData As New SortedList

            If oDP.NumRec <= nFORMINGLINE Then
                Return Nothing
            End If

            RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, lstPatternData, lstFormingData, afInd)

            tResults = GetResults(lstPatternData)

            FindIndicatorPatterns = tResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Reruns detection over all records and then draws every entry in the finished-pattern list
    ''' from its stored blob and key. The key supplies the start and end records, and the blob
    ''' supplies the last touch and the break.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase,
                                         ByVal oIndicatorLib As CIndicatorLibBase,
                                         ByVal oPlot As CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty
        Dim oBlob As CBlob
        Dim oData As CTrendline.structData
        Dim oML As CMultiLines
        Dim lstPatternData As SortedList
        Dim lstFormingData As SortedList
        Dim oLineCollection As System.Collections.IDictionaryEnumerator
        Dim oDictionaryEntry As DictionaryEntry
        Dim tStruct As structPatterns

        Try
            lstPatternData = New SortedList
            lstFormingData = New SortedList

            oML = New CMultiLines
            oData = New CTrendline.structData(oDP.ArrLow, oDP.ArrHigh, oDP.ArrClose, oDP, False)

            ' This call also loads mbDrawATRBand and mfATRMultiplier, which DrawPatternLines reads
            ' when drawing each entry below.
            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, oPlot, Nothing, lstPatternData, lstFormingData, Nothing)

            Dim aafPrice()() As Single

            aafPrice = New Single()() {oDP.ArrLow, oDP.ArrHigh}

            oLineCollection = lstPatternData.GetEnumerator()
            Do While oLineCollection.MoveNext()
                oDictionaryEntry = oLineCollection.Current
                tStruct = oDictionaryEntry.Value
                oBlob = tStruct.oBlob
                DrawPatternLines(oBlob, tStruct.tKey.nStartRec, tStruct.tKey.nEndRec, tStruct.nDirection, tStruct.tKey.nType, oPlot, oData, oIndicatorLib)

            Loop

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Redraws a single stored result. The blob is decoded relative to the given start record, and
    ''' a result whose blob is missing or has an error is skipped silently.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase,
                                            ByVal oIndicatorLib As CIndicatorLibBase,
                                            ByVal oPlot As CSystemPlotBase,
                                            ByVal tResult As TypePatternResult,
                                            ByVal nStartRec As Integer,
                                            ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oBlob As CBlob
            Dim oData As CTrendline.structData
            Dim oML As New CMultiLines

            oData = New CTrendline.structData(oDP.ArrLow, oDP.ArrHigh, oDP.ArrClose, oDP, False)

            ' nStartRec must be the same record the blob was encoded against, because the stored
            ' offsets are added back to it.
            oBlob = CBlob.DecodeBlob(tResult.anBlobData, nStartRec, nEndRec, oDP.NumRec)
            If oBlob Is Nothing OrElse oBlob.bHasError Then
                Exit Sub
            End If

            DrawPatternLines(oBlob, nStartRec, nEndRec, tResult.nDirection, tResult.nType, oPlot, oData, oIndicatorLib)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Draws indicator-based results on the afInd series, finding each result's start and end
    ''' records from its dates. A result whose date is not found (a negative record) or whose blob
    ''' fails to decode is skipped.
    ''' </summary>
    Public Sub PlotIndicatorPatterns(ByVal oDP As CNSDPBase,
                           ByVal oIndicatorLib As CIndicatorLibBase,
                           ByVal oPlot As CSystemPlotBase,
                           ByVal atResults() As CPatternBase.TypePatternResult,
                           ByVal afInd() As Single,
                           ByVal afMin() As Single,
                           ByVal afMax() As Single)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim nEndRec As Integer
            Dim nStartRec As Integer
            Dim oBlob As CBlob
            Dim oData As CTrendline.structData
            Dim oML As New CMultiLines

            oData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)

            For Each tRes As CPatternBase.TypePatternResult In atResults

                nStartRec = oDP.FindRecordByDate(tRes.dStartDate)
                nEndRec = oDP.FindRecordByDate(tRes.dEndDate)

                If nStartRec >= 0 AndAlso nEndRec >= 0 Then

                    oBlob = CBlob.DecodeBlob(tRes.anBlobData, nStartRec, nEndRec, oDP.NumRec)
                    If oBlob IsNot Nothing AndAlso Not oBlob.bHasError Then
                        DrawPatternLines(oBlob, nStartRec, nEndRec, tRes.nDirection, tRes.nType, oPlot, oData, oIndicatorLib)
                    End If

                End If

            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Draws one line from the series value at nStartRec to the break record. The line is fixed by
    ''' the values at nStartRec and at the last touch, then evaluated at the break. For example,
    ''' with (10, 50) and (20, 55) on the line and a break at record 30, the end point is 60.
    ''' </summary>
    Private Sub DrawPatternLines(ByVal oBlob As CBlob,
                                 ByVal nStartRec As Integer,
                                 ByVal nEndRec As Integer,
                                 ByVal nDirection As enuSignalSign,
                                 ByVal nType As enuPatternType,
                                 ByVal oPlot As CSystemPlotBase,
                                 ByVal oData As CTrendline.structData,
                                 ByVal oIndicatorLib As CIndicatorLibBase)

        Dim anPriceTimeX(1) As Integer
        Dim afPriceTimeY(1) As Single
        Dim dSlope As Double
        Dim dIntercept As Double
        Dim fError As Single
        Dim fStartVal As Single
        Dim fEndVal As Single
        Dim nLineType As Short

        anPriceTimeX(0) = nStartRec
        fStartVal = oData.ArrData(oBlob.nDataSelection)(nStartRec)
        afPriceTimeY(0) = fStartVal

        ' The two coefficients from PointSlope are passed to CLeastSquares.Value in the same
        ' order, so the end point lies on the line through the two sample points.
        CLeastSquares.PointSlope(nStartRec, fStartVal, oBlob.nLastTouch, oData.ArrData(oBlob.nDataSelection)(oBlob.nLastTouch), dSlope, dIntercept, fError)

        anPriceTimeX(1) = oBlob.nIndexBreakRec
        fEndVal = CSng(CLeastSquares.Value(dSlope, dIntercept, oBlob.nIndexBreakRec))
        afPriceTimeY(1) = fEndVal

        ' The line type is a display slot. Extensions use the direction's slot plus nEXTENSION
        ' (2), formed patterns use the direction's slot, and forming or expired lines use slot 4.
        If oBlob.bIsExtension Then
            nLineType = CTrendline.SignToData(nDirection) + nEXTENSION
        ElseIf nType = enuPatternType.enuPatternFormed Then
            nLineType = CTrendline.SignToData(nDirection)
        Else
            nLineType = nFORMINGLINE
        End If

        oPlot.PlotPricePolyLine(anPriceTimeX, afPriceTimeY, 2, manLineColor(nLineType), manLineStyle(nLineType), manLineWidth(nLineType))


        ' The band uses nEndRec, not the break record, and the line coefficients computed above.
        ' ATRBands fills the two x and y arrays, which are then drawn as separate polylines in the
        ' ATR Band slot.
        If mbDrawATRBand Then
            Dim afPriceY()() As Single
            Dim anTimeX(1)() As Integer
            ReDim afPriceY(1)

            ATRBands(mfATRMultiplier, nStartRec, nEndRec, dSlope, dIntercept, anTimeX(1), afPriceY(1), anTimeX(0), afPriceY(0), oData, oIndicatorLib)

            oPlot.PlotPricePolyLine(anTimeX(1), afPriceY(1), anTimeX(1).Length, manLineColor(nATRBAND), manLineStyle(nATRBAND), manLineWidth(nATRBAND))
            oPlot.PlotPricePolyLine(anTimeX(0), afPriceY(0), anTimeX(0).Length, manLineColor(nATRBAND), manLineStyle(nATRBAND), manLineWidth(nATRBAND))

        End If

    End Sub
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        Dim sNativeInfo As String = String.Empty

        Try
            ' TALNERIA and TLR codes need an exact, case-sensitive match, while TLF and EXP match by
            ' prefix. Any other code returns Nothing.
            Select Case sCode
                Case "TALNERIA2" : Return "Trend Line Break(2)"
                Case "TALNERIA3" : Return "Trend Line Break(3)"
                Case "TALNERIA4" : Return "Trend Line Break(4)"
                Case "TALNERIA5+" : Return "Trend Line Break(5+)"
                Case "TLR2" : Return "Trend Line Reversal(2)"
                Case "TLR3" : Return "Trend Line Reversal(3)"
                Case "TLR4" : Return "Trend Line Reversal(4)"
                Case "TLR5+" : Return "Trend Line Reversal(5+)"
                Case Else
                    If sCode.StartsWith("TLF") Then
                        Return "Trend Line, Forming"
                    ElseIf sCode.StartsWith("EXP") Then
                        Return "Trend Line, Expired"
                    End If
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Returns 20 codes. Break and reversal codes start at 2 pivots, while expired (EXP) and
    ''' forming (TLF) codes also cover 0 and 1.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()

        Dim sNativeInfo As String = String.Empty

        Try
            Return New String() {"TALNERIA2", "TALNERIA3", "TALNERIA4", "TALNERIA5+", "TLR2", "TLR3", "TLR4", "TLR5+",
                  "EXP0", "EXP1", "EXP2", "EXP3", "EXP4", "EXP5+",
                  "TLF0", "TLF1", "TLF2", "TLF3", "TLF4", "TLF5+"}
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        Dim sNativeInfo As String = String.Empty
        Dim sType As String
        Dim sPivotTerm As String
        Dim sSubMeas As String
        Dim sPatternCode As String

        Try
            Call ParseThePatternKey(sKey, sPatternCode, sType, sPivotTerm, sSubMeas)

            ' The type and sub-measurement join into codes such as "TALNERIA3" or "EXP5+", the form
            ' GetAllPatternCodes lists.
            Return sType & sSubMeas

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Returns no values here. The per-pattern measurements are built in DumpPattern as
    ''' afExtendedMeas and passed to AddNewPattern.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer,
                                                          ByVal lEndRec As Integer,
                                                          ByVal oDP As CNSDPBase,
                                                          ByVal oSignals As CSignalsBase,
                                                          ByVal oIndicators As CIndicatorLibBase,
                                                          ByVal nIndex As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Runs the whole detection. It loads the parameters, builds the data on prices or on afInd,
    ''' prepares ATR and, when needed, min/max data, merges earlier results, and then runs the break
    ''' search once for each pivot term that is switched on. Both lists are ByRef so that replacing
    ''' them reaches the caller.
    ''' </summary>
    Private Sub RunPatterns(ByVal nStartRec As Integer,
                                    ByVal nEndRec As Integer,
                                    ByVal oDP As CNSDPBase,
                                    ByVal oIndicatorLib As CIndicatorLibBase,
                                    ByVal oPlot As IOTSystemPlot,
                                    ByVal atResults() As CPatternBase.TypePatternResult,
                                    ByRef slPatternData As SortedList,
                                    ByRef slFormingData As SortedList,
                                    ByVal afInd() As Single)

        ' With Option Strict Off, each Single parameter is converted implicitly to the enum,
        ' integer or boolean type of its field.
        mnPivotTerm = (mafParamValue(enuPARMS.enuParmPivotTerm))
        mnFindReversals = (mafParamValue(enuPARMS.enuParmFindReversals))
        mnMinPoints = (mafParamValue(enuPARMS.enuParmMinPoints))
        mnMethod = mafParamValue(enuPARMS.enuParmMethod)

        mbDrawATRBand = (mafParamValue(enuPARMS.enuParmDrawATRBand) <> 0)
        mfATRMultiplier = mafParamValue(enuPARMS.enuParmATRMultiplier)
        mfDistanceLimit = mafParamValue(enuPARMS.enuParmDistanceLimit)
        mfLSFitR2 = mafParamValue(enuPARMS.enuParmR2)
        mnPatternsToReturn = mafParamValue(enuPARMS.enuParmPatterns)

        ' A line needs at least two points, so with fewer the method returns without searching and
        ' leaves the lists as they came in.
        If mnMinPoints < 2 Then Exit Sub

        Dim nPivotTerm As Integer
        Dim nTerm As enuTerm
        Dim oData As CTrendline.structData

        ' An indicator series is used as both the low and the high input, with no close.
        If afInd Is Nothing Then
            oData = New CTrendline.structData(oDP.ArrLow, oDP.ArrHigh, oDP.ArrClose, oDP, False)
        Else
            oData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)
        End If

        ' The 14-bar ATR is always set up, because FindNewPatterns uses it for its tolerance test
        ' even when no band is drawn.
        oData.InitAverageTrueRange(14, oIndicatorLib)
        If mnMethod <> enuMethod.enuMethodSearchForLines Then
            oData.InitMinMaxData(mnMethod)
        End If

        ' If any earlier result failed to rebuild or decode cleanly, all rebuilt state is
        ' discarded and detection starts from empty lists. atResults is ByVal, so clearing it only
        ' affects this call.
        If RebuildPatterns(atResults, slPatternData, slFormingData, oData) Then
            atResults = Nothing
            slPatternData = New SortedList
            slFormingData = New SortedList
        End If

        ' mnPivotTerm is a bit mask in which terms 0, 1 and 2 map to bits 1, 2 and 4. For example,
        ' a mask of 5 runs terms 0 and 2. A term whose pivot points cannot be initialised is
        ' skipped.
        nPivotTerm = 1
        For nTerm = 0 To 2
            If mnPivotTerm And nPivotTerm Then
                If oData.InitPivotPoints(nTerm, oIndicatorLib) Then
                    PatternTrendlineBreaks(nStartRec, nEndRec, oData, slPatternData, slFormingData)
                End If
            End If
            nPivotTerm = nPivotTerm << 1
        Next

        ' Frees the unused capacity the sorted list gained while patterns were being added.
        slPatternData.TrimToSize()

    End Sub
    ''' <summary>
    ''' Forming lines from earlier results are extended before the new search. Entries they add are
    ''' then already in slPatternData when DumpPattern checks for duplicate keys during the search.
    ''' </summary>
    Private Sub PatternTrendlineBreaks(ByVal nStartRec As Integer,
                                       ByVal nEndRec As Integer,
                                       ByVal oTLData As CTrendline.structData,
                                       ByRef slPatternData As SortedList,
                                       ByRef slFormingData As SortedList)

        ProcessFormingPatterns(oTLData, slPatternData, slFormingData)
        FindNewPatterns(oTLData, slPatternData, nStartRec, nEndRec)

    End Sub
    ''' <summary>
    ''' Takes each stored forming line of the current pivot term out of the forming list, rebuilds a
    ''' CTrendline from its key and blob, and extends it over the current data. Whatever it becomes,
    ''' whether formed, expired or still forming, goes into slPatternData through ExtendLine.
    ''' </summary>
    Private Sub ProcessFormingPatterns(ByVal oTLData As CTrendline.structData,
                                       ByRef slPatternData As SortedList,
                                       ByRef slFormingData As SortedList)

        Dim nIndex As Integer
        Dim oBlob As CBlob
        Dim oTL As CTrendline

        oTL = New CTrendline(mfLSFitR2, mnMinPoints)

        ' The loop runs backwards because RemoveAt shifts later entries, so going downward keeps
        ' the indexes still to visit valid.
        For nIndex = slFormingData.Count - 1 To 0 Step -1
            Dim tStruct As structPatterns = slFormingData.GetByIndex(nIndex)
            oBlob = tStruct.oBlob

            If oBlob.nPivotTerm = oTLData.nPivotTerm Then

                ' The entry is removed even when its key records are negative and it is not
                ' re-extended, so such entries are dropped.
                slFormingData.RemoveAt(nIndex)

                If tStruct.tKey.nStartRec >= 0 AndAlso _
                   tStruct.tKey.nEndRec >= 0 Then

                    oTL.Type = enuPatternType.enuPatternForming
                    oTL.DataSelection = oBlob.nDataSelection
                    oTL.StepDir = 1
                    oTL.IndexFoundAt = tStruct.nFormRec
                    oTL.IndexFirstData = tStruct.tKey.nStartRec
                    oTL.IndexFirstFound = tStruct.tKey.nStartRec
                    ' The key's end record is one past the last data bar, and the blob's last
                    ' touch becomes the last found pivot. Only these two records are restored as
                    ' touching pivots.
                    oTL.IndexLastData = tStruct.tKey.nEndRec - 1
                    oTL.IndexLastFound = oBlob.nLastTouch
                    oTL.SetTouchingPivots(New Integer() {oTL.IndexFirstFound, oTL.IndexLastFound})

                    ' The coefficients are recomputed from the two stored points, because the blob
                    ' keeps only indices and no fitted values.
                    CLeastSquares.PointSlope(oTL.IndexFirstFound,
                               oTLData.ArrData(oTL.DataSelection)(oTL.IndexFirstFound),
                               oTL.IndexLastFound,
                               oTLData.ArrData(oTL.DataSelection)(oTL.IndexLastFound),
                               oTL.CoefA, oTL.CoefB, oTL.CorrelationCoef)

                    ExtendLine(oTL, slPatternData, oTLData)

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Walks the pivots from nStartRec onward. At each pivot it fits a line backward, either by
    ''' searching the pivots or from min/max data, trims it and extends it forward to a break. Lines
    ''' that pass the R2 test and the ATR tolerance test are either stored at once, when the break
    ''' is recent, or extended further.
    ''' </summary>
    Private Sub FindNewPatterns(ByVal oTLData As CTrendline.structData,
                                ByRef slPatternData As SortedList,
                                ByVal nStartRec As Integer,
                                ByVal nEndRec As Integer)

        Dim fDeviation As Single
        Dim fData As Single
        Dim fLine As Single
        Dim eDataselection As CTrendline.enuDataSelection
        Dim nBegPivot As Integer = -1
        Dim nEndPivot As Integer
        Dim oTL As CTrendline

        oTL = New CTrendline(mfLSFitR2, mnMinPoints)
        oTL.StepDir = 1

        ' GetNextPivot advances both nBegPivot, which starts at -1, and nEndPivot, and picks the
        ' series for each pivot. The loop ends when it returns False.
        nEndPivot = nStartRec
        Do While CTrendline.GetNextPivot(oTLData, eDataselection, nBegPivot, nEndPivot)

            oTL.DataSelection = eDataselection
            oTL.IndexFoundAt = nEndPivot

            ' Any method other than the three defined ones ends the search for this pivot term.
            Select Case mnMethod

                Case enuMethod.enuMethodSearchForLines
                    oTL.ReverseFitPivots(CTrendline.enuStopCondition.AllowOneSkippedPivot, nEndPivot, oTLData, False)
                Case enuMethod.enuMethodUseMediumMinMax,
                     enuMethod.enuMethodUseLongMinMax
                    oTL.MMPivot(mnMethod, nBegPivot, nEndPivot, oTLData)
                Case Else
                    Exit Sub
            End Select

            ' The slope check is repeated after ReduceDataNBars because trimming the data can
            ' change the fitted line.
            If oTL.IsRightSlope Then

                oTL.IndexLastData = oTL.IndexLastFound

                oTL.ReduceDataNBars(oTLData)

                If oTL.IsRightSlope Then

                    ' Extension starts at the last touching pivot and searches only as far as the
                    ' current pivot, stopping at the first break.
                    oTL.IndexFoundAt = oTL.IndexLastFound
                    oTL.IndexLastSearchBar = nEndPivot

                    oTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak,
                                       CTrendline.enuExtendStop.StopAtBreak, oTLData)
                    oTL.IndexFoundAt = nEndPivot  'Reset index so the pattern will be at the correct location in the database.
                    ' The line's value at the first pivot must lie within ATR × multiplier of the
                    ' data there. For example, with ATR 2, a multiplier of 1 and data 100, the
                    ' line must be between 98 and 102.
                    fLine = CSng(oTL(nBegPivot))

                    fDeviation = oTLData.afATR(nBegPivot) * mfATRMultiplier
                    fData = oTLData.ArrData(oTL.DataSelection)(nBegPivot)

                    If oTL.PassedR2 AndAlso
                    fData - fDeviation <= fLine AndAlso
                    fLine <= fData + fDeviation Then

                        If oTL.FoundBreak Then
                            ' A break found during fitting is kept only if it lies 3 or fewer bars
                            ' before the current pivot. For example, with the pivot at 200, a
                            ' break at 197 is stored and one at 196 is not.
                            If nEndPivot - oTL.IndexBreakBounce <= nMAX_ALLOWABLE_BREAK_BEFORE_FOUND Then
                                DumpPattern(oTL, oTLData, slPatternData)
                            End If
                        Else
                            ExtendLine(oTL, slPatternData, oTLData)
                        End If

                    End If

                End If

            End If

        Loop

    End Sub
    ''' <summary>
    ''' Extends a line repeatedly. After each extension it stores any expired line the extension
    ''' produced and then the line itself, and if the line bounced it restarts from the bounce
    ''' record. A single line can therefore produce several reversal entries before a break, or
    ''' until it is no longer extended.
    ''' </summary>
    Private Sub ExtendLine(ByRef oTL As CTrendline,
                           ByRef slPatternData As SortedList,
                           ByVal oTLData As CTrendline.structData)

        Do
            ' The search limit is the first pivot plus the line's length times the Distance Limit,
            ' capped at the last record (see MaxLengthTillExpiration).
            oTL.IndexLastSearchBar = MaxLengthTillExpiration(oTL, oTLData)

            ' mnFindReversals chooses whether extension stops at a break, at a bounce, or at
            ' either.
            oTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, mnFindReversals, oTLData)

            If oTL.ExpiredLine IsNot Nothing Then

                DumpPattern(oTL.ExpiredLine, oTLData, slPatternData)

            End If

            DumpPattern(oTL, oTLData, slPatternData)

            ' Moving IndexFoundAt to the bounce gives the next pass a new key end record, so the
            ' next DumpPattern does not reject it as a duplicate.
            If oTL.FoundBounce Then
                oTL.IndexFoundAt = oTL.IndexBreakBounce
            End If

        Loop While oTL.FoundBounce

    End Sub
    ''' <summary>
    ''' Turns one CTrendline into a pattern. It builds the key, chooses the type code and direction,
    ''' fills the measurements, encodes the blob, and adds the pattern only if it passes the gap and
    ''' slope filters. A line whose break comes more than one bar after it was found also yields an
    ''' extra expired entry.
    ''' </summary>
    Private Sub DumpPattern(ByVal oTL As CTrendline,
                            ByVal oTLData As CTrendline.structData,
                            ByRef slPatternData As SortedList)

        Dim abEncoded() As Byte
        Dim afExtendedMeas() As Single
        Dim bExpired As Boolean
        Dim bSlopeTestOK As Boolean
        Dim nIndex As Integer
        Dim nMaxGap As Integer
        Dim nMinGap As Integer
        Dim nRelativeBreakRec As Integer
        Dim nDirection As enuSignalSign
        Dim nNewPivotTerm As enuTerm
        Dim oBlob As New CBlob

        nMinGap = 2000
        nMaxGap = 0
        ReDim afExtendedMeas(5)

        Dim sType As String
        Dim sKey As String
        Dim sSlope As String
        Dim sNumPivots As String
        Dim sPatternCode As String
        Dim tKey As structPatternKey

        tKey.nStartRec = oTL.IndexFirstFound
        ' The key ends at the later of the found record and the break or bounce record. Together
        ' with the start record and the type, this identifies the pattern uniquely in
        ' slPatternData.
        tKey.nEndRec = Math.Max(oTL.IndexFoundAt, oTL.IndexBreakBounce)
        tKey.nType = oTL.Type

        ' A key that is already stored is not added again, which stops the forming-line and
        ' new-line searches from storing the same line twice.
        If slPatternData.Contains(tKey) Then Exit Sub

        sType = Nothing

        If oTL.Type = enuPatternType.enuPatternFormed Then
            'Set pattern type for the break.
            If oTL.FoundBounce Then
                sType = "TLR"
                ' A bounce off the line signals the opposite way to the line's data sign, while a
                ' break signals with it.
                nDirection = 0 - oTL.DataSign

                ' The line counts as expired when its break or bounce is two or more bars after it
                ' was found. For example, found at 200 with a break at 203 is expired, but a break
                ' at 201 is not.
                If oTL.IndexFoundAt < oTL.IndexBreakBounce - 1 Then
                    bExpired = True
                End If
                afExtendedMeas(enuMEAS.Break_Type) = -1

            ElseIf oTL.FoundBreak Then

                ' In bounce-only mode, breaks produce no pattern at all.
                If mnFindReversals = CTrendline.enuExtendStop.StopAtBounce Then
                    Exit Sub
                Else

                    sType = "TALNERIA"
                    nDirection = oTL.DataSign

                    If oTL.IndexFoundAt < oTL.IndexBreakBounce - 1 Then
                        bExpired = True
                    End If
                    afExtendedMeas(enuMEAS.Break_Type) = 1

                End If
            End If

        ElseIf oTL.Type = enuPatternType.enuPatternExpired Then
            sType = "EXP"
            nDirection = enuSignalSign.enuNone
        Else
            sType = "TLF"
            nDirection = enuSignalSign.enuNone
            ' A forming line has no break yet, so its break record is set to the last data record
            ' and it is drawn to the end of the data.
            oTL.IndexBreakBounce = oTLData.NumRec - 1
        End If

        sSlope = LineSlopeWithSign(oTL.CoefB)
        ' Counts below 2 are raised to 2, and 5 or more become "5+". For example, 1 gives "2", 3
        ' gives "3" and 7 gives "5+".
        sNumPivots = IIf(oTL.NumPivots >= 5, "5+", Math.Max(oTL.NumPivots, 2))
        nNewPivotTerm = TermDesc(oTL.LengthFromFirstFound)

        afExtendedMeas(enuMEAS.Correlation_Coef) = oTL.CorrelationCoef
        afExtendedMeas(enuMEAS.Pivot_Term) = oTLData.nPivotTerm
        afExtendedMeas(enuMEAS.Num_Pivots) = Math.Max(oTL.NumPivots, 2)
        afExtendedMeas(enuMEAS.Slope) = LineSlopeInDegrees(oTL.CoefB)
        afExtendedMeas(enuMEAS.Length) = oTL.LengthFromFirstFound

        oBlob.nDataSelection = oTL.DataSelection
        oBlob.nPivotTerm = oTLData.nPivotTerm
        oBlob.nLastTouch = oTL.IndexLastFound
        oBlob.bIsExtension = False

        ' Measures the gaps between the first MinPoints touching pivots. After the loop nIndex
        ' equals MinPoints, so the next lines add the gap from the last of those pivots to the
        ' break. For example, with MinPoints 3, pivots at 10, 25 and 40 and a break at 60, the
        ' gaps are 15, 15 and 20, giving a minimum of 15 and a maximum of 20.
        For nIndex = 1 To oTL.MinPoints - 1

            nMaxGap = Math.Max(nMaxGap, oTL.TouchingPivots(nIndex) - oTL.TouchingPivots(nIndex - 1))
            nMinGap = Math.Min(nMinGap, oTL.TouchingPivots(nIndex) - oTL.TouchingPivots(nIndex - 1))

        Next nIndex
        nMaxGap = Math.Max(nMaxGap, oTL.IndexBreakBounce - oTL.TouchingPivots(nIndex - 1))
        nMinGap = Math.Min(nMinGap, oTL.IndexBreakBounce - oTL.TouchingPivots(nIndex - 1))

        ' An expired line first yields an EXP entry whose key ends one bar earlier, and then the
        ' main entry with the key end restored.
        If bExpired Then
            nRelativeBreakRec = oTL.IndexBreakBounce
            tKey.nEndRec = tKey.nEndRec - 1

            If Not slPatternData.Contains(tKey) Then
                sPatternCode = "EXP"
                sKey = MakePatternKey(nNewPivotTerm, sPatternCode, sSlope, sNumPivots)

                ' Capping the break at the EXP key's end means a later break is stored without an
                ' offset, so it decodes as that end record.
                oBlob.nIndexBreakRec = Math.Min(oTL.IndexBreakBounce, tKey.nEndRec)
                abEncoded = oBlob.EncodeBlob(oTLData, oTL.IndexFirstFound, oBlob.nIndexBreakRec, tKey.nEndRec)

                bSlopeTestOK = SlopeTest(tKey, oBlob, oTLData)
                If Not oBlob.bHasError And
                    nMinGap >= ParameterValue(enuPARMS.enuParmMinDistPnts) And
                    nMaxGap <= ParameterValue(enuPARMS.enuParmMaxDistPnts) And
                    bSlopeTestOK Then

                    AddNewPattern(nNewPivotTerm, sPatternCode, sSlope, sNumPivots, sKey,
                                  PatternDescription(sKey), msName,
                                  tKey.nStartRec, oTL.IndexFoundAt, tKey.nEndRec,
                                  enuPatternType.enuPatternExpired, 0, oBlob,
                                  abEncoded, slPatternData, oTLData.oDP,
                                  afExtendedMeas, mnPatternsToReturn, nMinGap, nMaxGap)
                End If

                oBlob.nIndexBreakRec = nRelativeBreakRec
                ' This runs only when the EXP key was new. The found record moves to just after
                ' the EXP entry's end, and that value is passed to AddNewPattern for the main
                ' entry.
                oTL.IndexFoundAt = tKey.nEndRec + 1
            End If

            ' Restores the key end that was lowered for the EXP entry, so the main entry keeps its
            ' original key.
            tKey.nEndRec = tKey.nEndRec + 1

        Else
            oBlob.nIndexBreakRec = oTL.IndexBreakBounce
        End If

        sKey = MakePatternKey(nNewPivotTerm, sType, sSlope, sNumPivots)

        ' Encodes the blob against the first found pivot, the same record that DecodeBlob will
        ' receive as the key's start.
        abEncoded = oBlob.EncodeBlob(oTLData, oTL.IndexFirstFound, oTL.IndexBreakBounce, tKey.nEndRec)

        bSlopeTestOK = SlopeTest(tKey, oBlob, oTLData)

        ' All four conditions are evaluated, because And does not short-circuit. The gap limits
        ' come from parameters 5 and 6, and the slope limits come from SlopeTest.
        If Not oBlob.bHasError And
            nMinGap >= ParameterValue(enuPARMS.enuParmMinDistPnts) And
            nMaxGap <= ParameterValue(enuPARMS.enuParmMaxDistPnts) And
            bSlopeTestOK Then
            AddNewPattern(nNewPivotTerm, sType, sSlope, sNumPivots, sKey,
                          PatternDescription(sKey), msName,
                          tKey.nStartRec, oTL.IndexFoundAt, tKey.nEndRec,
                          oTL.Type, nDirection, oBlob, abEncoded,
                          slPatternData, oTLData.oDP, afExtendedMeas,
                          mnPatternsToReturn, nMinGap, nMaxGap)
        End If

    End Sub
    ''' <summary>
    ''' Computes the slope per bar between the series values at the key's start and at the last
    ''' touch, passes it through NormalizedSlope, and accepts it when its absolute value lies
    ''' between parameters 7 and 8 (Minimum Angle and Maximum Angle). If the two records are equal,
    ''' the Single division gives a non-finite value instead of throwing.
    ''' </summary>
    Private Function SlopeTest(ByVal tKey As structPatternKey,
                      ByVal oBlob As CBlob,
                      ByVal oTLData As CTrendline.structData) As Boolean

        Dim fSlope As Single
        Dim fStartVal As Single
        Dim fEndVal As Single
        Dim nStartRec As Integer
        Dim nEndRec As Integer

        nStartRec = tKey.nStartRec
        fStartVal = oTLData.ArrData(oBlob.nDataSelection)(nStartRec)
        nEndRec = oBlob.nLastTouch
        fEndVal = oTLData.ArrData(oBlob.nDataSelection)(nEndRec)
        fSlope = (fEndVal - fStartVal) / (nEndRec - nStartRec)
        fSlope = NormalizedSlope(oTLData, fSlope)
        Return ((Math.Abs(fSlope) >= ParameterValue(7)) And (Math.Abs(fSlope) <= ParameterValue(8)))
    End Function

    ''' <summary>
    ''' Returns the last bar to search: the first pivot plus the first-to-found length times
    ''' mfDistanceLimit, rounded by CInt, capped at the final record. For example, first pivot 100,
    ''' length 50 and limit 1.5 give 175, which becomes 159 when there are only 160 records.
    ''' </summary>
    Private Function MaxLengthTillExpiration(ByVal oTL As CTrendline,
                                             ByVal oTLData As CTrendline.structData) As Integer

        Return Math.Min(oTL.IndexFirstFound + CInt(oTL.LengthFirstFoundFoundAt * mfDistanceLimit), oTLData.NumRec - 1)

    End Function
    ''' <summary>
    ''' Loads earlier results into the two lists, putting forming lines in slFormingData and every
    ''' other type in slPatternData. It returns True if any result failed to rebuild or had a blob
    ''' error, and RunPatterns then discards all of them.
    ''' </summary>
    Private Function RebuildPatterns(ByVal atResults() As CPatternBase.TypePatternResult,
                                     ByRef slPatternData As SortedList,
                                     ByRef slFormingData As SortedList,
                                     ByVal oData As CTrendline.structData) As Boolean

        Dim bError As Boolean
        Dim nIndex As Integer
        Dim tStruct As structPatterns

        'Populate the data structures.
        If atResults Is Nothing Then
            ' With no earlier results the function ends here and returns False, so RunPatterns
            ' keeps the lists it was given.
            Exit Function
        End If

        For nIndex = 0 To atResults.Length - 1

            ' RebuildPattern's result is ORed in, so one failure anywhere makes the whole rebuild
            ' report an error.
            bError = bError Or tStruct.RebuildPattern(atResults(nIndex), oData.oDP)
            ' The blob is decoded against the rebuilt key's start and end. A result whose blob
            ' decodes to Nothing is left out of both lists without counting as an error.
            tStruct.oBlob = CBlob.DecodeBlob(atResults(nIndex).anBlobData, tStruct.tKey.nStartRec, tStruct.tKey.nEndRec, oData.NumRec)

            If tStruct.oBlob IsNot Nothing Then

                bError = bError Or DirectCast(tStruct.oBlob, CBlob).bHasError
                ' When two results share a key, the first one is kept and later ones are ignored.
                If tStruct.tKey.nType = enuPatternType.enuPatternForming Then
                    If Not slFormingData.Contains(tStruct.tKey) Then
                        'Add new value.
                        slFormingData.Add(tStruct.tKey, tStruct)
                    End If

                Else
                    If Not slPatternData.Contains(tStruct.tKey) Then
                        'Add new value
                        slPatternData.Add(tStruct.tKey, tStruct)
                    End If
                End If
            End If
        Next

        Return bError

    End Function

End Class
