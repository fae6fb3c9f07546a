' Finds trendline patterns, meaning lines fitted through pivot points of low/high price data or of
' an indicator array, and records each one as a forming, signal (break or reversal) or expired
' pattern in a SortedList keyed by start record, end record and type. Every find and plot entry
' point that searches goes through RunPatterns. RunPatterns reads the parameters into fields,
' prepares the trendline data, optionally seeds the lists from prior results, and then, for each
' selected pivot term, re-extends stored forming lines before searching for new ones. ExtendLine
' grows each accepted line and DumpPattern records it, packing the drawing state into a
' bit-encoded CBlob. The plot methods decode that blob and redraw the line with DrawPatternLines,
' using the parameter fields left by the last RunPatterns call.
Imports ZenveLor
Imports VTIndicators110
Imports System.Drawing
Imports System.Runtime.InteropServices


''' <summary>
''' Trendline pattern recognizer built on CPatternBase; the parameter values it works from are read
''' from mafParamValue or MyBase.ParameterValue, indexed by enuPARMS.
''' </summary>
Public Class CPatternTrendlines
    Inherits CPatternBase

    ''' <summary>
    ''' Three-way return filter; the field mnPatternsToReturn below is typed from
    ''' modCommonPattern.enuPatterns, not from this enum.
    ''' </summary>
    Public Enum enuPatterns
        enuPatternsFormedOnly = -1
        enuPatternsReturnAll = 0
        enuPatternsFormedAndFormingOnly = 1
    End Enum

    ''' <summary>
    ''' Positions of each parameter in the parameter arrays, so the member order must match their
    ''' layout; enuNumParameters equals the count of members above it (15).
    ''' </summary>
    Public Enum enuPARMS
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
    ''' Slots of the afMeasurements array built in DumpPattern; enuNumMeasurements (6) sizes that
    ''' array.
    ''' </summary>
    Public Enum enuMEAS
        Pivot_Term
        Break_Type
        Slope
        Length
        Correlation_Coef
        Num_Pivots
        enuNumMeasurements
    End Enum


    ''' <summary>
    ''' Starts at 1, so the medium and long min/max methods are 2 and 3; RunPatterns and
    ''' FindNewPatterns pass these integer values straight to InitMinMaxData and MMPivot.
    ''' </summary>
    Public Enum enuMethod
        enuMethodSearchForLines = 1
        enuMethodUseMediumMinMax
        enuMethodUseLongMinMax
    End Enum

    ''' <summary>
    ''' Compact drawing state stored with each pattern; nLastTouch and nIndexBreakRec hold absolute
    ''' record indexes in memory but are stored as offsets from the pattern's first pivot.
    ''' </summary>
    Class CBlob
        Public nDataSelection As CTrendline.enuDataSelection
        Public nPivotTerm As enuTerm
        Public bIsExtension As Boolean
        Public nLastTouch As Integer
        Public nIndexBreakRec As Integer
        Public bHasError As Boolean

        ''' <summary>
        ''' Bit layout: 1 bit data selection, 2 bits pivot term, 1 bit extension flag, 11 bits
        ''' last-touch offset, 1 flag bit, then 11 more bits of break offset only when that flag is
        ''' set, so 16 or 27 bits in all.
        ''' </summary>
        Public Function EncodeBlob(ByVal oTLData As CTrendline.structData, _
                ByVal nFirstPivot As Integer, ByVal nIndexBreakRec As Integer, _
                ByVal nEndRec As Integer) As Byte()

            Dim sNativeStack As String = String.Empty
            Try
                ' Offsets are taken from nFirstPivot so they fit in 11 bits. For example, first
                ' pivot 100 and last touch 2200 give 2100, which is above 2047, so the blob is
                ' flagged and Nothing is returned.
                Dim nLen As Integer = nLastTouch - nFirstPivot
                Dim oBitEncoder As New CBitEncoder
                ' 2 ^ 11 - 1 = 2047, the largest unsigned value that fits in 11 bits.
                Dim nMaxLen As Integer = 2 ^ 11 - 1

                If nLen > nMaxLen OrElse nIndexBreakRec - nFirstPivot > nMaxLen Then
                    bHasError = True
                    Return Nothing
                End If

                oBitEncoder.OpenBitEncoder(4)
                oBitEncoder.Encode(1, nDataSelection)
                oBitEncoder.Encode(2, nPivotTerm)
                oBitEncoder.Encode(1, bIsExtension)
                oBitEncoder.Encode(11, nLen)
                ' The break offset is written only when the break comes before the pattern's end
                ' record; otherwise DecodeBlob puts nEndRec back in its place, which saves 11
                ' bits.
                If nIndexBreakRec < nEndRec Then
                    oBitEncoder.Encode(1, True)
                    oBitEncoder.Encode(11, nIndexBreakRec - nFirstPivot)
                Else
                    oBitEncoder.Encode(1, False)
                End If

                Dim aBytes() As Byte = oBitEncoder.CloseBitEncoder
                ' Or keeps any error already set on this blob, such as one set by an earlier
                ' encode.
                bHasError = bHasError Or oBitEncoder.HasError
                Return aBytes
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Function

        ''' <summary>
        ''' Reverses EncodeBlob. nStartRec must be the same first-pivot index used when encoding,
        ''' because both offsets are added back to it.
        ''' </summary>
        Public Shared Function DecodeBlob(ByVal aByte() As Byte, ByVal nStartRec As Integer, _
                ByVal nEndRec As Integer, ByVal nNumRec As Integer) As CBlob

            Dim sNativeStack As String = String.Empty
            Try
                Dim oBitDecoder As New CBitEncoder
                Dim oBlob As New CBlob

                ' Start or end records outside 0 to nNumRec-1 jump to ErrorHandler, so the
                ' function returns Nothing instead of a flagged blob.
                If nStartRec < 0 Or nStartRec >= nNumRec Then GoTo ErrorHandler
                If nEndRec < 0 Then GoTo ErrorHandler
                If nEndRec >= nNumRec Then GoTo ErrorHandler

                oBitDecoder.OpenBitDecoder(aByte)

                oBlob.nDataSelection = CType(oBitDecoder.Decode(1, GetType(Integer)), CTrendline.enuDataSelection)
                oBlob.nPivotTerm = CType(oBitDecoder.Decode(2, GetType(Integer)), enuTerm)
                oBlob.bIsExtension = CBool(oBitDecoder.Decode(1, GetType(Boolean)))
                ' For example, nStartRec 500 with a stored offset of 40 gives nLastTouch 540.
                oBlob.nLastTouch = CInt(oBitDecoder.Decode(11, GetType(Integer))) + nStartRec
                If CBool(oBitDecoder.Decode(1, GetType(Boolean))) Then
                    oBlob.nIndexBreakRec = CInt(oBitDecoder.Decode(11, GetType(Integer))) + nStartRec
                Else
                    ' With no stored break, the line is taken to run to the pattern's end record.
                    oBlob.nIndexBreakRec = nEndRec
                End If

                oBitDecoder.CloseBitDecoder()

                ' Check for any errors
                oBlob.bHasError = oBlob.bHasError Or oBitDecoder.HasError Or oBlob.nLastTouch >= nNumRec

                ' The blob is returned even when bHasError is set, which includes a last touch at
                ' or beyond nNumRec, so callers must test the flag.
                Return oBlob

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

' Reached only through the GoTo range checks; the function then ends without setting a result and
' returns Nothing.
ErrorHandler:
        End Function
    End Class

    ''' <summary>
    ''' Serves both as the minimum record count: the find methods return Nothing at 4 records or
    ''' fewer; and as the plot style for forming and expired lines in DrawPatternLines.
    ''' </summary>
    Private Const nFORMINGLINE As Integer = 4
    ''' <summary>
    ''' Plot style given to the ATR band lines.
    ''' </summary>
    Private Const nATRBAND As Integer = 5
    Private Const dLSFITR As Double = 0.98
    ''' <summary>
    ''' Added to the direction-based plot style for lines whose blob has bIsExtension set.
    ''' </summary>
    Private Const nEXTENSION As Integer = 2
    ''' <summary>
    ''' A newly found line that has already broken is recorded only if its break/bounce bar is at
    ''' most this many bars before the current pivot.
    ''' </summary>
    Private Const nMAX_ALLOWABLE_BREAK_BEFORE_FOUND As Integer = 3

    ''' <summary>
    ''' These parameter fields are set only by RunPatterns; DrawPatternLines and the other helpers
    ''' read whatever the last run left in them.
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

    ''' <summary>
    ''' One flag per parameter; NumUserParms and ParameterEditable both read this array.
    ''' </summary>
    Public mabParmIsEditable() As Boolean
    Private mnNumUserEditable As Integer

    ''' <summary>
    ''' Always True, which tells callers that earlier results may be passed back in atResults for
    ''' RebuildPatterns to reuse.
    ''' </summary>
    Public Overrides ReadOnly Property UsesPriorResults() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts the True entries in mabParmIsEditable.
    ''' </summary>
    Public Overloads ReadOnly Property NumUserParms() As Integer
        Get
            Dim n As Integer
            Dim sNativeStack As String = String.Empty
            Try
                For i As Integer = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(i) Then n = n + 1
                Next

                Return n
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' An index outside the array returns False instead of throwing.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    Return False
                Else
                    Return mabParmIsEditable(nIndex)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Searches nStartRec..nEndRec on price data, seeded with any prior results. Only slPatternData
    ''' is returned; slFormingData just holds forming patterns that come back in through atResults.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
            ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, _
            ByVal nStartRec As Integer, ByVal nEndRec As Integer) As ZenveLor.CPatternBase.TypePatternResult()

        Dim sNativeStack As String = String.Empty
        Try
            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList

            ' For example, with NumRec = 4 nothing is searched and Nothing is returned.
            If oDP.NumRec <= nFORMINGLINE Then Return Nothing
            Call RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, slPatternData, slFormingData, Nothing)
            Return modCommonPattern.GetResults(slPatternData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs a fresh search over every record with no prior results and returns the full pattern
    ''' data instead of result records.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, _
                ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As ZenveLor.CPatternBase.TypePatternData()

        Dim sNativeStack As String = String.Empty
        Try
            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList

            If oDP.NumRec <= nFORMINGLINE Then Return Nothing
            Call RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, Nothing, Nothing, slPatternData, slFormingData, Nothing)
            Return modCommonPattern.GetData(slPatternData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Same as FindPatterns, but the search runs on afInd, which RunPatterns uses for both the low
    ''' and the high series.
    ''' </summary>
    Public Function FindIndicatorPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
            ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, _
            ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afInd() As Single) As ZenveLor.CPatternBase.TypePatternResult()

        Dim sNativeStack As String = String.Empty
        Try
            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList

            If oDP.NumRec <= nFORMINGLINE Then Return Nothing
            Call RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, slPatternData, slFormingData, afInd)
            Return modCommonPattern.GetResults(slPatternData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Reruns the full detection and draws each pattern from its in-memory CBlob instead of
    ''' decoding stored bytes; oData is a separate price-based structure used only for drawing.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNativeStack As String = String.Empty
        Try
            Dim arPoints()() As Single
            Dim oData As CTrendline.structData
            Dim slPatternData As New SortedList
            Dim slFormingData As New SortedList
            Dim oLines As New CMultiLines

            oData = New CTrendline.structData(oDP.ArrLow, oDP.ArrHigh, oDP.ArrClose, oDP, False)
            Call RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, oPlot, Nothing, slPatternData, slFormingData, Nothing)
            ReDim arPoints(1)
            arPoints(0) = oDP.ArrLow
            arPoints(1) = oDP.ArrHigh

            ' Draw active patterns
            For Each oDictionaryEntry As DictionaryEntry In slPatternData
                Dim oPattern As modCommonPattern.structPatterns = CType(oDictionaryEntry.Value, modCommonPattern.structPatterns)
                Dim oBlob As CBlob = CType(oPattern.oBlob, CBlob)
                Call DrawPatternLines(oBlob, oPattern.tKey.nStartRec, oPattern.tKey.nEndRec, _
                        oPattern.nDirection, oPattern.tKey.nType, oLines, oData, oIndicatorLib)
            Next
            ' All collected lines are plotted in one call, using the class's line colour, style
            ' and width.
            Call oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws one stored result by decoding its bytes. nStartRec must be that pattern's start
    ''' record, because DecodeBlob adds the stored offsets to it.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.CSystemPlotBase, _
            ByVal tResult As ZenveLor.CPatternBase.TypePatternResult, _
            ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeStack As String = String.Empty
        Try
            Dim oBlob As CBlob
            Dim oData As CTrendline.structData
            Dim oLines As New CMultiLines

            oData = New CTrendline.structData(oDP.ArrLow, oDP.ArrHigh, oDP.ArrClose, oDP, False)
            oBlob = CBlob.DecodeBlob(tResult.anBlobData, nStartRec, nEndRec, oDP.NumRec)
            ' A blob that is out of range (Nothing) or flagged as bad draws nothing.
            If oBlob Is Nothing OrElse oBlob.bHasError Then Exit Sub
            Call DrawPatternLines(oBlob, nStartRec, nEndRec, _
                    tResult.nDirection, tResult.nType, oLines, oData, oIndicatorLib)
            oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws stored results on indicator data. Each result's start and end dates are mapped to
    ''' records, and results whose dates are not found (negative index) are skipped.
    ''' </summary>
    Public Sub PlotIndicatorPatterns(ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.CSystemPlotBase, _
            ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, _
            ByVal afInd() As Single, ByVal afMin() As Single, ByVal afMax() As Single, ByVal bPriceChart As Boolean)

        Dim sNativeStack As String = String.Empty
        Try
            Dim nStartInd As Integer
            Dim nEndInd As Integer
            Dim oBlob As CBlob
            Dim oData As CTrendline.structData
            Dim oLines As New CMultiLines

            oData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)
            For Each oPattern As ZenveLor.CPatternBase.TypePatternResult In atResults
                nStartInd = oDP.FindRecordByDate(oPattern.dStartDate)
                nEndInd = oDP.FindRecordByDate(oPattern.dEndDate)
                If nStartInd >= 0 AndAlso nEndInd >= 0 Then
                    oBlob = CBlob.DecodeBlob(oPattern.anBlobData, nStartInd, nEndInd, oDP.NumRec)
                    If Not oBlob.bHasError Then
                        Call DrawPatternLines(oBlob, nStartInd, nEndInd, oPattern.nDirection, _
                                oPattern.nType, oLines, oData, oIndicatorLib)
                    End If
                End If
            Next
            ' On a price chart the lines use price scaling; otherwise they are plotted against the
            ' afMin/afMax range.
            If bPriceChart Then
                Call oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)
            Else
                Call oLines.PlotFullMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot, afMin, afMax)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a pattern's line from its blob. It takes the selected series' values at nStartRec
    ''' and at nLastTouch, computes coefficients through those two points, and evaluates them at
    ''' nIndexBreakRec to get the line's end price. It can optionally add ATR bands using the same
    ''' coefficients.
    ''' </summary>
    Private Sub DrawPatternLines(ByVal oBlob As CBlob, ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer, ByVal nDirection As enuSignalSign, ByVal nType As enuPatternType, _
            ByRef oLines As CMultiLines, ByVal oData As CTrendline.structData, ByVal oIndicatorLib As CIndicatorLibBase)

        Dim dM As Double
        Dim dB As Double
        Dim fR2 As Single
        Dim fPrice As Single, fPrice2 As Single
        Dim nPlotStyle As Short
        Dim aATRBandUpperX()() As Integer
        Dim aATRBandUpperY()() As Single

        ' Draw Trend Lines
        fPrice = oData.ArrData(CInt(oBlob.nDataSelection))(nStartRec)
        fPrice2 = oData.ArrData(CInt(oBlob.nDataSelection))(oBlob.nLastTouch)
        Call CLeastSquares.PointSlope(nStartRec, fPrice, oBlob.nLastTouch, fPrice2, dM, dB, fR2)
        fPrice2 = CSng(CLeastSquares.Value(dM, dB, oBlob.nIndexBreakRec))
        ' Style choice: extensions use the direction-based style plus nEXTENSION, signals use the
        ' direction-based style, and every other type (forming, expired) uses nFORMINGLINE.
        If oBlob.bIsExtension Then
            nPlotStyle = CShort(CTrendline.SignToData(nDirection) + nEXTENSION)
        ElseIf nType = CPatternBase.enuPatternType.Signal Then
            nPlotStyle = CShort(CTrendline.SignToData(nDirection))
        Else
            nPlotStyle = nFORMINGLINE
        End If
        Call oLines.AddNewLine(nStartRec, fPrice, oBlob.nIndexBreakRec, fPrice2, nPlotStyle, CType(0, enuBoxStyle), oData.oDP)

        ' mbDrawATRBand and mfATRMultiplier come from the last RunPatterns call on this instance,
        ' not from the stored pattern.
        If mbDrawATRBand Then
            ReDim aATRBandUpperX(1)
            ReDim aATRBandUpperY(1)
            Call modCommonPattern.ATRBands(mfATRMultiplier, nStartRec, nEndRec, dM, dB, _
                    aATRBandUpperX(1), aATRBandUpperY(1), _
                    aATRBandUpperX(0), aATRBandUpperY(0), oData, oIndicatorLib)

            ' Each band is added as its own polyline of X/Y arrays returned by ATRBands, with the
            ' point count taken from the X array.
            Call oLines.AddNewLine(aATRBandUpperX(1), aATRBandUpperY(1), aATRBandUpperX(1).Length, nATRBAND, CType(0, enuBoxStyle))
            Call oLines.AddNewLine(aATRBandUpperX(0), aATRBandUpperY(0), aATRBandUpperX(0).Length, nATRBAND, CType(0, enuBoxStyle))
        End If
    End Sub

    ''' <summary>
    ''' Returns the same fixed text whatever code is passed.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            Return "Dummy Description"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Reports a single pattern code, "All".
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeStack As String = String.Empty
        Try
            Dim sParts(0) As String
            sParts(0) = "All"
            Return sParts
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The pattern key serves as its own code.
    ''' </summary>
    Public Overloads Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            Return sKey
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Splits the key with ParseThePatternKey and maps the break-type part to readable text with
    ''' the length part in brackets; for example, type "TLR" with length "3" gives "Trend Line
    ''' Reversal (3)". Any unrecognised type is echoed as it stands.
    ''' </summary>
    Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim sPatternName As String
                Dim sBreakType As String
                Dim sSlope As String
                Dim sLength As String
                Call modPatternUtils.ParseThePatternKey(sKey, sPatternName, sBreakType, sSlope, sLength)

                Dim strPatternDescription As String
                Select Case sBreakType
                    Case "TALNERIA"      ' Trend Line Break
                        strPatternDescription = "Trend Line Break (" & sLength & ")"
                    Case "TLR"      ' Trend Line Reversal
                        strPatternDescription = "Trend Line Reversal (" & sLength & ")"
                    Case "TLF"      ' Forming Line
                        strPatternDescription = "Forming Line (" & sLength & ")"
                    Case "EXP"      ' Expired Line
                        strPatternDescription = "Expired Line (" & sLength & ")"
                    Case Else
                        strPatternDescription = sBreakType & " (" & sLength & ")"
                End Select

                Return strPatternDescription

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing; the measurements for this class are filled in DumpPattern and stored
    ''' through AddNewPattern instead.
    ''' </summary>
    Public Overloads Overrides Function CalculateSystemMeasurements(ByVal lStartRec _
            As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As _
            CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sNativeStack As String = String.Empty
        Try
            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Drives every search. The order is: read parameters, build the data structure, initialise ATR
    ''' and optional min/max data, seed the lists from prior results, then scan each selected pivot
    ''' term. slPatternData and slFormingData are ByRef because the lists may be replaced.
    ''' </summary>
    Private Sub RunPatterns(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As IOTSystemPlot, _
            ByVal atResults() As CPatternBase.TypePatternResult, ByRef slPatternData As SortedList, _
            ByRef slFormingData As SortedList, ByVal afInd() As Single)

        ' Get the parameter values
        mnPivotTerm = CInt(mafParamValue(CInt(enuPARMS.enuParmPivotTerm)))
        mnFindReversals = CInt(mafParamValue(CInt(enuPARMS.enuParmFindReversals)))
        mnMinPoints = CInt(mafParamValue(CInt(enuPARMS.enuParmMinPoints)))
        mnMethod = CInt(mafParamValue(CInt(enuPARMS.enuParmMethod)))
        mbDrawATRBand = mafParamValue(CInt(enuPARMS.enuParmDrawATRBand)) <> 0
        mfATRMultiplier = mafParamValue(CInt(enuPARMS.enuParmATRMultiplier))
        mfDistanceLimit = mafParamValue(CInt(enuPARMS.enuParmDistanceLimit))
        mfLSFitR2 = mafParamValue(CInt(enuPARMS.enuParmR2))
        mnPatternsToReturn = CInt(mafParamValue(CInt(enuPARMS.enuParmPatterns)))

        ' With fewer than two minimum points, no line can be fitted, so the caller's lists are
        ' left as they were.
        If mnMinPoints < 2 Then Exit Sub

        Dim oData As CTrendline.structData
        ' In indicator mode, afInd stands in for both the low and the high series, and no close
        ' series is given.
        If afInd Is Nothing Then
            oData = New CTrendline.structData(oDP.ArrLow, oDP.ArrHigh, oDP.ArrClose, oDP, False)
        Else
            oData = New CTrendline.structData(afInd, afInd, Nothing, oDP, True)
        End If
        ' The 14-bar ATR sets the tolerance band that FindNewPatterns applies through afATR, and
        ' the band width in ATRBands.
        Call oData.InitAverageTrueRange(14, oIndicatorLib)

        ' Min/max data is prepared only for the two min/max methods (2 and 3).
        If mnMethod <> enuMethod.enuMethodSearchForLines Then
            Call oData.InitMinMaxData(CInt(mnMethod))
        End If

        ' If any prior result failed to rebuild or decode, all of them are dropped and both lists
        ' are replaced with empty ones, so the scan starts fresh.
        If RebuildPatterns(atResults, slPatternData, slFormingData, oData) Then
            atResults = Nothing
            slPatternData = New SortedList
            slFormingData = New SortedList
        End If

        ' Get the pivot points and call trendline breaks
        Dim nTerm As Integer = 1
        ' mnPivotTerm is a bit mask: bit 1 selects term 0, bit 2 term 1 and bit 4 term 2. For
        ' example, 5 scans terms 0 and 2. The loop always makes three passes.
        Dim enumTerm As enuTerm = CType(0, enuTerm)
        While True
            If (mnPivotTerm And nTerm) Then
                ' A term whose pivot points fail to initialise is skipped.
                If oData.InitPivotPoints(enumTerm, oIndicatorLib) Then
                    Call PatternTrendlineBreaks(nStartRec, nEndRec, oData, slPatternData, slFormingData)
                End If
            End If
            nTerm <<= 1
            enumTerm += 1
            If enumTerm > 2 Then Exit While
        End While

        ' Releases spare capacity once all terms have added their patterns.
        slPatternData.TrimToSize()
    End Sub

    ''' <summary>
    ''' Re-extends the stored forming lines for the current term first, then searches for new lines
    ''' from nStartRec to nEndRec.
    ''' </summary>
    Private Sub PatternTrendlineBreaks(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
            ByVal oTLData As CTrendline.structData, _
            ByRef slPatternData As SortedList, ByRef slFormingData As SortedList)

        Call ProcessFormingPatterns(oTLData, slPatternData, slFormingData)
        Call FindNewPatterns(oTLData, slPatternData, nStartRec, nEndRec)

    End Sub

    ''' <summary>
    ''' Walks the forming list from the end, because RemoveAt shifts the entries after it; going
    ''' backwards keeps the remaining indexes valid. Only patterns of the current pivot term are
    ''' removed and re-extended, so the others wait for their own term's pass.
    ''' </summary>
    Private Sub ProcessFormingPatterns(ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList)

        Dim oTL As New CTrendline(mfLSFitR2, mnMinPoints)
        Dim nIndex As Integer = slFormingData.Count - 1
        Do While nIndex >= 0                        ' Look through forming trendlines
            Dim oPattern As modCommonPattern.structPatterns = CType(slFormingData.GetByIndex(nIndex), modCommonPattern.structPatterns)
            Dim oBlob As CBlob = CType(oPattern.oBlob, CBlob)
            If oBlob.nPivotTerm = oTLData.nPivotTerm Then
                slFormingData.RemoveAt(nIndex)
                ' A pattern with a negative key record is still removed but is not re-extended.
                If oPattern.tKey.nStartRec >= 0 AndAlso oPattern.tKey.nEndRec >= 0 Then
                    oTL.Type = enuPatternType.Forming
                    oTL.DataSelection = oBlob.nDataSelection
                    oTL.StepDir = 1                               ' step through data ascending index
                    oTL.IndexFoundAt = oPattern.nFormRec    ' point to start extending line(next to pattern found for trendline reverse/break)
                    oTL.IndexFirstData = oPattern.tKey.nStartRec
                    oTL.IndexFirstFound = oPattern.tKey.nStartRec
                    ' The stored end record is one past the last data bar the line had covered.
                    oTL.IndexLastData = oPattern.tKey.nEndRec - 1
                    oTL.IndexLastFound = oBlob.nLastTouch
                    ' The blob keeps only the first and last touches, so the line is rebuilt
                    ' through those two points and any pivots in between are lost.
                    oTL.SetTouchingPivots(New Integer() {oTL.IndexFirstFound, oTL.IndexLastFound})
                    Call CLeastSquares.PointSlope(oTL.IndexFirstFound, _
                            oTLData.ArrData(oTL.DataSelection)(oTL.IndexFirstFound), _
                            oTL.IndexLastFound, _
                            oTLData.ArrData(oTL.DataSelection)(oTL.IndexLastFound), _
                            oTL.CoefA, oTL.CoefB, oTL.CorrelationCoef)
                    Call ExtendLine(oTL, slPatternData, oTLData)
                End If
            End If
            nIndex -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Walks pivots from nStartRec with GetNextPivot, which advances nPivot and nLastPivot and sets
    ''' eData to the series to use. Each pivot is fitted with the chosen method, trimmed, extended
    ''' to a break and tested against an ATR tolerance. Lines that pass are either recorded at once
    ''' (if they already broke) or handed to ExtendLine.
    ''' </summary>
    Private Sub FindNewPatterns(ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList, _
            ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim eData As CTrendline.enuDataSelection
        Dim nLastPivot As Integer = -1
        Dim nPivot As Integer
        Dim fTLPrice As Single
        Dim fATR As Single
        Dim fBarPrice As Single

        Dim oTL As New CTrendline(mfLSFitR2, mnMinPoints)
        oTL.StepDir = 1
        nPivot = nStartRec
        While CTrendline.GetNextPivot(oTLData, eData, nLastPivot, nPivot)
            ' Progress and cancel checks run on every pivot except with the medium min/max method;
            ' a cancel leaves whatever patterns were already recorded.
            If Not mnMethod = enuMethod.enuMethodUseMediumMinMax AndAlso Not ZenveLor.modMain.goProcess Is Nothing Then
                Call ZenveLor.modMain.goProcess.DoEvents(False)
                If ZenveLor.modMain.goProcess.ProcessIsCanceled Then Exit Sub
            End If
            oTL.DataSelection = eData
            oTL.IndexFoundAt = nPivot
            Select Case mnMethod
                Case enuMethod.enuMethodSearchForLines         ' Original Search method
                    oTL.ReverseFitPivots(CTrendline.enuStopCondition.AllowOneSkippedPivot, nPivot, oTLData, False)

                Case enuMethod.enuMethodUseMediumMinMax, enuMethod.enuMethodUseLongMinMax
                    oTL.MMPivot(CInt(mnMethod), nLastPivot, nPivot, oTLData)

                ' An unrecognised method stops the whole search for this term.
                Case Else
                    Exit Sub
            End Select

            If oTL.IsRightSlope Then
                ' Limits the data to the last touching pivot before ReduceDataNBars, so that
                ' breaks can be checked from there.
                oTL.IndexLastData = oTL.IndexLastFound  ' Do this to cleanup first TL's (to check for breaks)
                Call oTL.ReduceDataNBars(oTLData)

                If oTL.IsRightSlope Then                ' may have chged w/ reducing data to pivots
                    ' ExtendToBreak starts from the last touch. IndexFoundAt is then set back to
                    ' nPivot, because the line value read next and the key built in DumpPattern or
                    ' ExtendLine both depend on it.
                    oTL.IndexFoundAt = oTL.IndexLastFound   ' try to reduce num pivots to locate true slope
                    oTL.IndexLastSearchBar = nPivot
                    oTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, _
                            CTrendline.enuExtendStop.StopAtBreak, oTLData)
                    oTL.IndexFoundAt = nPivot
                    fTLPrice = CSng(oTL(nLastPivot))
                    fATR = oTLData.afATR(nLastPivot) * mfATRMultiplier
                    fBarPrice = oTLData.ArrData(oTL.DataSelection)(nLastPivot)
                    ' The fitted line at the last pivot must lie within the bar value plus or
                    ' minus ATR times the multiplier. For example, with value 50, ATR 2 and
                    ' multiplier 1.5 the band is 47 to 53, so a line value of 52.5 passes and 53.5
                    ' fails.
                    If oTL.PassedR2 AndAlso fBarPrice - fATR <= fTLPrice AndAlso fTLPrice <= fBarPrice + fATR Then
                        If oTL.FoundBreak Then
                            ' make sure bounce bar was recent
                            If nPivot - oTL.IndexBreakBounce <= nMAX_ALLOWABLE_BREAK_BEFORE_FOUND Then
                                Call DumpPattern(oTL, oTLData, slPatternData)
                            End If
                        Else
                            Call ExtendLine(oTL, slPatternData, oTLData)
                        End If
                    End If
                End If
            End If
        End While
    End Sub


    ' Extended trendline pattern looks for start and end at current date
    Private Sub ExtendLine(ByRef oTL As CTrendline, ByRef slPatternData As SortedList, ByVal oTLData As CTrendline.structData)
        ' Each pass caps the search at MaxLengthTillExpiration, extends until the stop condition
        ' set by mnFindReversals, records any expired sub-line and then the line itself. After a
        ' bounce it continues from the bounce bar, so one line can yield several reversal
        ' patterns. The loop ends at the first pass without a bounce.
        Do
            oTL.IndexLastSearchBar = MaxLengthTillExpiration(oTL, oTLData)
            oTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, mnFindReversals, oTLData)
            If oTL.ExpiredLine IsNot Nothing Then
                Call DumpPattern(oTL.ExpiredLine, oTLData, slPatternData)
            End If
            Call DumpPattern(oTL, oTLData, slPatternData)

            If oTL.FoundBounce Then
                oTL.IndexFoundAt = oTL.IndexBreakBounce
            Else    ' Err don't expect to jump out of WHILE here

            End If
        Loop While oTL.FoundBounce

    End Sub

    ''' <summary>
    ''' Turns a fitted line into a pattern. It builds the key, chooses the break type and direction,
    ''' fills the measurements and blob, and measures the pivot spacing. It may record an extra
    ''' "EXP" pattern one bar shorter, then records the main pattern only if it passes the spacing
    ''' and slope filters.
    ''' </summary>
    Private Sub DumpPattern(ByVal oTL As CTrendline, ByVal oTLData As CTrendline.structData, _
            ByRef slPatternData As SortedList)

        Dim oBlob As New CBlob
        ' Starts above any gap expected here, so the first pivot gap replaces it.
        Dim nMinLength As Integer = 2000
        Dim nMaxLength As Integer = 0
        Dim aBytes() As Byte
        Dim afMeasurements(CInt(enuMEAS.enuNumMeasurements) - 1) As Single
        Dim bLineExpired As Boolean
        Dim i As Integer

        ' Set up the keys
        Dim tKey As modCommonPattern.structPatternKey
        With tKey
            .nStartRec = oTL.IndexFirstFound
            ' The pattern ends at whichever comes later, the found bar or the break/bounce bar;
            ' duplicates are matched on this start, end and type.
            .nEndRec = System.Math.Max(oTL.IndexFoundAt, oTL.IndexBreakBounce)
            .nType = oTL.Type
        End With

        If slPatternData.Contains(tKey) Then Exit Sub      ' already have this pattern

        Dim sBreakType As String = Nothing
        Dim eDirection As enuSignalSign
        If oTL.Type = enuPatternType.Signal Then
            If oTL.FoundBounce Then
                sBreakType = "TLR"      ' trendline reversal
                eDirection = CType(-oTL.DataSign, enuSignalSign)
                ' The line counts as expired when the found bar is more than one bar before the
                ' break/bounce. For example, found 150 with a bounce at 153 gives 150 < 152, so it
                ' is expired; with a bounce at 152 it is not.
                bLineExpired = oTL.IndexFoundAt < oTL.IndexBreakBounce - 1
                afMeasurements(enuMEAS.Break_Type) = -1

            ElseIf oTL.FoundBreak Then
                ' When the search stops at bounces, breaks are not recorded.
                If mnFindReversals = CTrendline.enuExtendStop.StopAtBounce Then Exit Sub
                sBreakType = "TALNERIA"      ' trendline break
                eDirection = CType(oTL.DataSign, enuSignalSign)
                bLineExpired = oTL.IndexFoundAt < oTL.IndexBreakBounce - 1
                afMeasurements(enuMEAS.Break_Type) = 1

            End If
        Else
            If oTL.Type = enuPatternType.Expired Then
                sBreakType = "EXP"
                eDirection = CType(0, enuSignalSign)
            Else
                sBreakType = "TLF"
                eDirection = CType(0, enuSignalSign)
                ' A forming line is drawn and measured up to the last record.
                oTL.IndexBreakBounce = oTLData.NumRec - 1
            End If
        End If

        Dim sSlope As String = modCommonPattern.LineSlopeWithSign(oTL.CoefB)
        ' Pivot counts of 5 or more share the single bucket "5+" in the key.
        Dim sNumPivots As String = CStr(IIf(oTL.NumPivots >= 5, "5+", oTL.NumPivots))
        Dim eTerm As ZenveLor.enuTerm = modCommonPattern.TermAsPivotTerm(oTLData.nPivotTerm)
        afMeasurements(enuMEAS.Correlation_Coef) = oTL.CorrelationCoef
        ' Parameters
        afMeasurements(enuMEAS.Pivot_Term) = oTLData.nPivotTerm
        ' Features
        afMeasurements(enuMEAS.Num_Pivots) = oTL.NumPivots
        afMeasurements(enuMEAS.Slope) = modCommonPattern.LineSlopeInDegrees(oTL.CoefB)
        afMeasurements(enuMEAS.Length) = oTL.LengthFromFirstFound
        ' set the blob
        oBlob.nDataSelection = oTL.DataSelection
        oBlob.nPivotTerm = oTLData.nPivotTerm
        oBlob.nLastTouch = oTL.IndexLastFound
        oBlob.bIsExtension = False
        ' Measures the gaps between consecutive touching pivots among the first MinPoints. After
        ' the loop i equals MinPoints, so the next two lines add the gap from the last of those
        ' pivots to the break/bounce. For example, MinPoints 3 with touches at 100, 110 and 125
        ' and a break at 140 gives gaps of 10, 15 and 15, so min 10 and max 15.
        For i = 1 To oTL.MinPoints - 1
            nMaxLength = Math.Max(nMaxLength, oTL.TouchingPivots(i) - oTL.TouchingPivots(i - 1))
            nMinLength = Math.Min(nMinLength, oTL.TouchingPivots(i) - oTL.TouchingPivots(i - 1))
        Next
        nMaxLength = Math.Max(nMaxLength, oTL.IndexBreakBounce - oTL.TouchingPivots(i - 1))
        nMinLength = Math.Min(nMinLength, oTL.IndexBreakBounce - oTL.TouchingPivots(i - 1))

        ' An expired line first yields a separate "EXP" pattern ending one bar earlier. Afterwards
        ' the break record is restored, IndexFoundAt is moved to the original end, and the key end
        ' is put back for the main pattern.
        If bLineExpired Then
            Dim nIndexBreakBounce As Integer = oTL.IndexBreakBounce
            tKey.nEndRec -= 1
            If Not slPatternData.Contains(tKey) Then
                Dim sKey As String
                Dim sExpiredType As String
                ' can't be expired twice
                sExpiredType = "EXP"
                sKey = Me.MakePatternKey(eTerm, sExpiredType, sSlope, sNumPivots)
                ' The expired pattern's line cannot run past its own shortened end record.
                oBlob.nIndexBreakRec = System.Math.Min(oTL.IndexBreakBounce, tKey.nEndRec)
                Dim bLenOK As Boolean
                aBytes = oBlob.EncodeBlob(oTLData, oTL.IndexFirstFound, oBlob.nIndexBreakRec, tKey.nEndRec)
                bLenOK = SlopeTest(tKey, oBlob, oTLData)
                ' Uses non-short-circuit And, so every condition is evaluated. The pattern is kept
                ' only when the blob encoded cleanly, the smallest gap is at least MinDistPnts,
                ' the largest is at most MaxDistPnts, and the slope is within the angle range.
                If Not oBlob.bHasError And _
                        nMinLength >= MyBase.ParameterValue(enuPARMS.enuParmMinDistPnts) And _
                        nMaxLength <= MyBase.ParameterValue(enuPARMS.enuParmMaxDistPnts) And _
                        bLenOK Then
                    ' correlation coef depracated
                    Call modCommonPattern.AddNewPattern(eTerm, sExpiredType, sSlope, sNumPivots, _
                            sKey, Me.PatternDescription(sKey), msName, _
                            tKey.nStartRec, oTL.IndexFoundAt, tKey.nEndRec, _
                            CPatternBase.enuPatternType.Expired, _
                            CPatternBase.enuSignalSign.Neutral, _
                            oBlob, aBytes, slPatternData, oTLData.oDP, _
                            afMeasurements, mnPatternsToReturn, nMinLength, nMaxLength)
                End If
                oBlob.nIndexBreakRec = nIndexBreakBounce
                oTL.IndexFoundAt = tKey.nEndRec + 1
            End If
            tKey.nEndRec += 1
        Else
            oBlob.nIndexBreakRec = oTL.IndexBreakBounce
        End If
        ' The main pattern's key uses the break type chosen above; for expired lines it comes
        ' after the "EXP" pattern.
        Dim sKeyClose As String = Me.MakePatternKey(eTerm, sBreakType, sSlope, sNumPivots)

        Dim bOKLen As Boolean
        ' nEndRec is passed so that a break at or after the key end is left out of the blob and
        ' restored as the end record on decode.
        aBytes = oBlob.EncodeBlob(oTLData, oTL.IndexFirstFound, oTL.IndexBreakBounce, tKey.nEndRec)
        bOKLen = SlopeTest(tKey, oBlob, oTLData)

        If Not oBlob.bHasError And _
                nMinLength >= MyBase.ParameterValue(enuPARMS.enuParmMinDistPnts) And _
                nMaxLength <= MyBase.ParameterValue(enuPARMS.enuParmMaxDistPnts) And _
                bOKLen Then

            ' correlation coef depracated
            Call modCommonPattern.AddNewPattern(eTerm, sBreakType, sSlope, sNumPivots, _
                    sKeyClose, Me.PatternDescription(sKeyClose), msName, _
                    tKey.nStartRec, oTL.IndexFoundAt, tKey.nEndRec, _
                    oTL.Type, eDirection, _
                    oBlob, aBytes, slPatternData, oTLData.oDP, _
                    afMeasurements, mnPatternsToReturn, nMinLength, nMaxLength)
        End If
    End Sub

    ''' <summary>
    ''' Slope from the pattern's start record to its last touch on the selected series, normalised
    ''' by NormalizedSlope. Its absolute value must lie within MinAngle..MaxAngle inclusive. For
    ''' example, from 10 at record 100 to 12 at record 120, the raw slope is 0.1 before
    ''' normalisation.
    ''' </summary>
    Private Function SlopeTest(ByVal tKey As modCommonPattern.structPatternKey, ByVal oBlob As CBlob, ByVal oTLData As CTrendline.structData) As Boolean
        Dim nStartRec As Integer = tKey.nStartRec
        Dim fPriceStart As Single = oTLData.ArrData(CInt(oBlob.nDataSelection))(nStartRec)
        Dim nEndRec As Integer = oBlob.nLastTouch
        Dim fPriceEnd As Single = oTLData.ArrData(CInt(oBlob.nDataSelection))(nEndRec)
        Dim fSlope As Single = (fPriceEnd - fPriceStart) / (nEndRec - nStartRec)
        fSlope = modCommonPattern.NormalizedSlope(oTLData, fSlope)

        Return Math.Abs(fSlope) >= MyBase.ParameterValue(enuPARMS.enuParmMinAngle) And Math.Abs(fSlope) <= MyBase.ParameterValue(enuPARMS.enuParmMaxAngle)
    End Function

    ''' <summary>
    ''' The farthest bar a line may be extended to: the first touch plus DistanceLimit times the
    ''' length from first touch to found bar, capped at the last record. For example, 100 + CInt(50
    ''' × 1.5) = 175.
    ''' </summary>
    Private Function MaxLengthTillExpiration(ByVal oTL As CTrendline, _
            ByVal oTLData As CTrendline.structData) As Integer

        Return Math.Min(oTL.IndexFirstFound + _
                CInt(oTL.LengthFirstFoundFoundAt * mfDistanceLimit), _
                oTLData.NumRec - 1)

    End Function

    ''' <summary>
    ''' Rebuilds each prior result into a pattern and decodes its blob against the key's start and
    ''' end. Forming patterns go to slFormingData and the rest to slPatternData, and keys already
    ''' present are not added again. Returns False when atResults is Nothing, and True if any
    ''' rebuild or blob reported an error.
    ''' </summary>
    Private Function RebuildPatterns(ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, ByRef slPatternData As SortedList, _
            ByRef slFormingData As SortedList, ByVal oData As CTrendline.structData) As Boolean

        If atResults Is Nothing Then Exit Function

        Dim nIndex As Integer
        Dim bError As Boolean
        Dim oPattern As modCommonPattern.structPatterns

        For nIndex = 0 To atResults.Length - 1
            bError = bError Or oPattern.RebuildPattern(atResults(nIndex), oData.oDP)
            oPattern.oBlob = CBlob.DecodeBlob(atResults(nIndex).anBlobData, oPattern.tKey.nStartRec, oPattern.tKey.nEndRec, oData.NumRec)
            ' A blob that DecodeBlob returns as Nothing (key out of range) is skipped and not
            ' counted as an error.
            If oPattern.oBlob IsNot Nothing Then
                bError = bError Or CType(oPattern.oBlob, CBlob).bHasError
                If oPattern.tKey.nType = enuPatternType.Forming Then
                    If Not slFormingData.Contains(oPattern.tKey) Then
                        slFormingData.Add(oPattern.tKey, oPattern)
                    End If
                Else
                    If Not slPatternData.Contains(oPattern.tKey) Then
                        slPatternData.Add(oPattern.tKey, oPattern)
                    End If
                End If
            End If
        Next
        Return bError
    End Function
End Class
