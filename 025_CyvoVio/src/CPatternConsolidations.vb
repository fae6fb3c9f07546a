' Finds consolidation patterns in a price series and either stores them as results or draws them,
' as a detector plugged into CPatternBase. FindPatterns, FindAllPatterns and PlotAllPatterns all
' go through RunPatterns. RunPatterns copies every parameter from mafParamValue into the
' m-prefixed fields and restores prior results. Then, for each pivot term chosen in a bit mask, it
' extends still-forming patterns and scans new pivots. For each pivot, TestConstraints fits a high
' and a low trendline backwards, GetAnchors searches earlier pivots for a start bar, ExtendPattern
' pushes the lines forward, and PerformFinalTests and DumpPattern store survivors in a SortedList
' keyed by tKey. Each stored pattern carries a CBlob whose EncodeBlob bytes let DecodeBlob rebuild
' its two lines later, so the fields must be loaded before any helper runs.
Imports ZenveLor
Imports System.Runtime.InteropServices

''' <summary>
''' Every detection entry point builds its SortedLists afresh, so between calls the instance keeps
''' only the parameter copies in the fields below and the edit flags.
''' </summary>
Public Class CPatternConsolidations
    Inherits CPatternBase

    ''' <summary>
    ''' Registers this detector with the base class. The name, type and default arrays are matched
    ''' by position, and that position is the enuPARMS or enuMEAS value used elsewhere. An insertion
    ''' must therefore go in at the same index in every array and in the enum. For instance,
    ''' position 14 is "Line Fit R2", typed Float with default 0.9, and is read back through
    ''' enuPARMS.enuParmR2.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Consolidations", "CON", "Consolidations after a lead-in move: a pair of trend lines around a narrowing or level range, formed when one line breaks and expired when both do.")
        ' Three display lines; the third name sits at the index held in nANCHORLINE.
        InitializeDisplaySettings(3, New String() {"Low Line", "High Line", "Anchor Line"})
        InitializeParameters(35, New String() {"Pivot Terms", "Break Type", "Display Target", "Minimum Points", "Minimum Lead-in Height", "Maximum Lead-in Height", "Minimum Lead-in Width", "Maximum Lead-in Width", "Minimum Left Consolidation Height", "Maximum Left Consolidation Height", "Minimum Right Consolidation Height", "Maximum Right Consolidation Height", "Minimum Consolidation Width", "Maximum Consolidation Width", "Line Fit R2", "Maximum Break Distance Factor", "Maximum Centerline Variance", "Maximum Centerline Slope", "Maximum Upper Line Slope", "Maximum Lower Line Slope", "Minimum Aspect Ratio", "Maximum Aspect Ratio", "Horizontal Target Factor", "Minimum Lead-in Ratio", "Maximum Lead-in Ratio", "Maximum Lead-in Retracement", "Maximum Pattern Retrace Factor", "Maximum Opposite Extension", "Minimum Pattern Length", "Maximum Pattern Length", "Centerline Allowance", "Anchor To EB Factor", "Patterns", "Minimum Width Ratio", "Maximum Width Ratio"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {CTrendline.enuPivotTerms.nAll, CTrendline.enuExtendStop.StopAtBreak, 1, 2, 0, 100, 3, 250, 0, 1000, 0, 1000, 3, 250, 0.9, 1, 1, 1000, 1000, 1000, 0, 1000, 0.5, 0, 1000, 100, 1, 1, 10, 500, 0.5, 1, modCommonPattern.enuPatterns.enuPatternsFormedAndFormingOnly, 0, 1000})
        ' All 35 flags are True, so NumUserParms returns 35 unless a caller changes this public
        ' array.
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True, True}
        ' Indices 0, 1 and 32 are the three Enum-typed parameters (pivot term, break type,
        ' patterns), each bound to the enum whose values it may take.
        InitializeParameterEnum(0, GetType(CTrendline.enuPivotTerms))
        InitializeParameterEnum(1, GetType(CTrendline.enuExtendStop))
        InitializeParameterEnum(32, GetType(modCommonPattern.enuPatterns))
        ' Seventeen names in enuMEAS order; the detection code writes tPattern.afMeasurments by
        ' the same indices.
        InitializeSystemMeasurements(17, New String() {"Pivot Term", "Break Type", "Number of Pivots", "Lead-in Height", "Lead-in Width", "Left Consolidation Height", "Right Consolidation Height", "Consolidation Width", "Pattern Length", "Centerline Slope", "Upper Line Slope", "Lower Line Slope", "Aspect Ratio", "Lead-in Retracement", "Lead-in Ratio", "Centerline Variance", "Width Ratio"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

#Region "Module Data and Objects"
    ''' <summary>
    ''' Position of each parameter in mafParamValue and in the constructor's arrays;
    ''' enuNumParameters comes out as 35, the parameter count.
    ''' </summary>
    Public Enum enuPARMS As Integer
        enuParmPivotTerm = 0
        enuParmBreakType
        enuParmDisplayTarget
        enuParmMinPoints
        enuParmMinLeadinHeight
        enuParmMaxLeadinHeight
        enuParmMinLeadinWidth
        enuParmMaxLeadinWidth
        enuParmMinLeftConsolidationHeight
        enuParmMaxLeftConsolidationHeight
        enuParmMinRightConsolidationHeight
        enuParmMaxRightConsolidationHeight

        enuParmMinConsolidationWidth
        enuParmMaxConsolidationWidth

        enuParmR2
        enuParmMaxBreakDistFactor
        enuParmMaxCenterLineVariance
        enuParmMaxCenterLineSlope
        enuParmMaxUpperLineSlope
        enuParmmaxLowerLineSlope
        enuParmMinAspectRatio
        enuParmMaxAspectRatio
        enuParmHorzTargetFactor
        enuParmMinLeadinRatio
        enuParmmaxLeadinRatio
        enuParmMaxLeadInRetracement
        enuParmMaxPatternRetraceFactor
        enuParmMaxOppositeExtension
        enuParmMinPatternLength
        enuParmMaxPatternLength
        enuParmCenterlineAllowance
        enuParmAnchorToEBFactor
        enuParmPatterns
        enuParmMinWidthRatio
        enuParmmaxWidthRatio
        enuNumParameters
    End Enum

    ''' <summary>
    ''' Index into afMeasurments; enuNumMeasurements (17) sizes that array in FindNewPatterns,
    ''' TestConstraints and ExtendPattern.
    ''' </summary>
    Public Enum enuMEAS As Integer
        Pivot_Term = 0
        Break_Type
        Num_Pivots
        Leadin_Height
        Leadin_Width
        Left_Consolidation_Height
        Right_Consolidation_Height
        Consolidation_Width
        Pattern_Length
        Centerline_Slope
        Upperline_Slope
        Lowerline_Slope
        Aspect_Ratio
        Leadin_Retracement
        Leadin_Ratio
        Centerline_Variance
        Width_Ratio
        enuNumMeasurements
    End Enum

    ''' <summary>
    ''' Equals the position of "Anchor Line" among the display-line names registered in the
    ''' constructor.
    ''' </summary>
    Private Const nANCHORLINE As Integer = 2

    ''' <summary>
    ''' Bit mask of pivot terms to scan, as RunPatterns tests it: bit value 1 selects enuTermShort,
    ''' 2 the next term, 4 the one after, and so on.
    ''' </summary>
    Private mnPivotTerm As CTrendline.enuPivotTerms
    ''' <summary>
    ''' Read by DrawPatternLines, which is why PlotSpecificPattern reloads it from the parameters
    ''' before drawing.
    ''' </summary>
    Private mbDisplayTarget As Boolean
    ''' <summary>
    ''' Minimum pivot count handed to every CTrendline built here; DumpPattern also stores it as the
    ''' Num_Pivots measurement.
    ''' </summary>
    Private mnMinPoints As Integer
    Private mfLSFitR2 As Single
    Private mfMaxBreakDistFactor As Single
    Private mfMaxCenterLineVariance As Single
    Private mfMaxCenterLineSlope As Single
    Private mfMaxUpperLineSlope As Single
    Private mfMaxLowerLineSlope As Single
    Private mfTooNarrowFactor As Single
    Private mfMinAspectRatio As Single
    Private mfMaxAspectRatio As Single
    Private mfMinLeadinHeight As Single
    Private mfMaxLeadinHeight As Single
    Private mnMinLeadinWidth As Integer
    Private mnMaxLeadinWidth As Integer
    Private mfMinLeftConsolidationHeight As Single
    Private mfMaxLeftConsolidationHeight As Single
    Private mfMinRightConsolidationHeight As Single
    Private mfMaxRightConsolidationHeight As Single
    Private mnMinConsolidationWidth As Integer
    Private mnMaxConsolidationWidth As Integer
    Private mfMinWidthRatio As Single
    Private mfMaxWidthRatio As Single
    Private mfHorzTargetFactor As Single
    Private mfMinLeadinRatio As Single
    Private mfMaxLeadinRatio As Single
    Private mfMaxLeadinRetracement As Single
    Private mfMaxOppositeExtension As Single
    Private mnMinPatternLength As Integer
    Private mnMaxPatternLength As Integer
    Private mfMaxPatternRetraceFactor As Single
    Private mfCenterlineAllowance As Single
    Private mfAnchorToEBFactor As Single
    Private nPatternsToReturn As modCommonPattern.enuPatterns
    ''' <summary>
    ''' Break-type parameter tested in GetAnchors. With StopAtBreak only the Xor-Low case passes,
    ''' and with StopAtBounce only the Xor-High case. With any other value both pass.
    ''' </summary>
    Private mnFindReversals As CTrendline.enuExtendStop
    ''' <summary>
    ''' Period handed to CTrendline.GetAvgPivotSwing whenever fAPS is computed.
    ''' </summary>
    Private mnAPSPeriod As Integer
    ''' <summary>
    ''' Per-parameter edit flags indexed by enuPARMS.
    ''' </summary>
    Public mabParmIsEditable() As Boolean
    Private mnNumUserEditable As Integer

    ''' <summary>
    ''' Per-pattern state shared by every detection step and by drawing. oTLs(0) is the low-price
    ''' line and oTLs(1) the high-price line. oEBTL, oLITL and oBreakTL are references to those same
    ''' two objects, so refitting one through a role reference changes the line in oTLs too.
    ''' </summary>
    Public Class CBlob
        ''' <summary>
        ''' Bar of the first found pivot of the line chosen as oLITL in TestConstraints; DecodeBlob
        ''' restores it and makes it the first data bar of oLITL.
        ''' </summary>
        Public nLI As Integer
        ''' <summary>
        ''' First data bar of oEBTL, the line that broke when extended backwards in TestConstraints.
        ''' </summary>
        Public nEB As Integer
        ''' <summary>
        ''' Data selection of oLITL. It is stored in one bit and used directly as an index into oTLs
        ''' and into same-side arrays, so it must stay 0 for Low and 1 for High.
        ''' </summary>
        Public nLIDataSelection As CTrendline.enuDataSelection
        ''' <summary>
        ''' Stored in two bits; PatternConsolidations extends a forming blob only during the pass
        ''' whose pivot term matches this value.
        ''' </summary>
        Public nPivotTerm As enuTerm
        Public nAnchor As Integer 'This is the absolute Start rec of the pattern
        ''' <summary>
        ''' Always two elements: index 0 holds the Low-selection line and index 1 the High-selection
        ''' line, as set in FindNewPatterns and DecodeBlob.
        ''' </summary>
        Public oTLs() As CTrendline
        Public oEBTL As CTrendline
        Public oLITL As CTrendline
        ''' <summary>
        ''' Set once one line breaks; it stays Nothing for forming patterns, and DumpPattern then
        ''' reports direction 0.
        ''' </summary>
        Public oBreakTL As CTrendline
        ''' <summary>
        ''' Close-price line from nLI to the end of the pattern; PerformFinalTests fits it, and
        ''' DrawPatternLines builds it when a decoded blob lacks it.
        ''' </summary>
        Public oMidLine As CTrendline
        ''' <summary>
        ''' Raised when EncodeBlob cannot fit the offsets or DecodeBlob yields indices past the
        ''' data; PlotSpecificPattern and RebuildPatterns treat such a blob as unusable.
        ''' </summary>
        Public bHasError As Boolean

        ''' <summary>
        ''' Packs the blob into bits, with every bar index stored as an offset from nStartRec, so
        ''' all stored indices must be at or after nStartRec. The field order here must match
        ''' DecodeBlob exactly, because no field carries a tag.
        ''' </summary>
        Public Function EncodeBlob(ByVal nStartRec As Integer, ByVal nEndRec As Integer) As Byte()
            Dim sNativeInfo As String = String.Empty
            Try
                Dim abytBuff() As Byte
                Dim oEncoder As New CBitEncoder
                ' The widest value to store is the larger of nEndRec and both lines' last found
                ' pivots, measured from nStartRec.
                Dim nNumBits As Integer,
                    nMaxLength As Integer = Math.Max(nEndRec, Math.Max(oTLs(1).IndexLastFound, oTLs(0).IndexLastFound)) - nStartRec 'relative

                ' Counts the bits that offset needs, for example 200 shifts to zero after 8 steps,
                ' so 8 bits; an offset of 256 needs 9, and an offset of 0 gives a width of 0.
                While (nMaxLength > 0)
                    nNumBits += 1
                    nMaxLength >>= 1
                End While

                ' The width itself is written in 4 bits, so it cannot exceed 15; offsets of 32768
                ' bars or more mark the blob as failed and produce no bytes.
                If nNumBits > 15 Then
                    bHasError = True
                    Return Nothing
                End If

                oEncoder.OpenBitEncoder(26)
                ' One bit for the data selection and two for the pivot term, then the 4-bit width
                ' that every later index field uses.
                oEncoder.Encode(1, CInt(nLIDataSelection))
                oEncoder.Encode(2, CInt(nPivotTerm))
                oEncoder.Encode(4, nNumBits)
                oEncoder.Encode(nNumBits, nLI - nStartRec)
                oEncoder.Encode(nNumBits, nEB - nStartRec)
                oEncoder.Encode(nNumBits, oTLs(1).IndexFirstFound - nStartRec)
                oEncoder.Encode(nNumBits, oTLs(1).IndexLastFound - nStartRec)
                oEncoder.Encode(nNumBits, oTLs(0).IndexFirstFound - nStartRec)
                oEncoder.Encode(nNumBits, oTLs(0).IndexLastFound - nStartRec)
                ' The break bar is written only when a break line exists and breaks before
                ' nEndRec; the flag bit tells DecodeBlob whether that extra field follows.
                If oBreakTL IsNot Nothing AndAlso oBreakTL.IndexBreakBounce < nEndRec Then
                    oEncoder.Encode(1, True)
                    oEncoder.Encode(nNumBits, oBreakTL.IndexBreakBounce - nStartRec)
                Else
                    oEncoder.Encode(1, False)
                End If

                abytBuff = oEncoder.CloseBitEncoder()
                ' Encoder errors are merged into bHasError so callers see one flag.
                bHasError = bHasError Or oEncoder.HasError

                Return abytBuff
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds a blob from EncodeBlob bytes plus the pattern's start, end and form bars. Each
        ''' line is refit by least squares through just its stored first and last found pivots, on
        ''' highs for the High line and lows for the Low line. The result is a line through those
        ''' two pivots, which can differ from a fit over more pivots. Returns Nothing when a bar
        ''' argument is outside the data.
        ''' </summary>
        Public Shared Function DecodeBlob(ByVal aByte() As Byte, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nFormRec As Integer, ByVal fLSFitR2 As Single, ByVal nMinPoints As Integer, _
                                    ByVal nPatternType As CPatternBase.enuPatternType, ByVal nPatternDir As CPatternBase.enuSignalSign, ByVal oDP As CNSDPBase) As CBlob
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nEndRec2 As Integer, nNumBits As Integer
                Dim oDecoder As New CBitEncoder
                Dim oRetBlob As New CBlob, oEBTL As CTrendline, oLITL As CTrendline
                ' Same construction as in FindNewPatterns: index 1 reads highs and index 0 reads
                ' lows, both stepping forward.
                Dim oTrendlines() As CTrendline = {New CTrendline(fLSFitR2, nMinPoints), New CTrendline(fLSFitR2, nMinPoints)}
                oTrendlines(1).DataSelection = CTrendline.enuDataSelection.High
                oTrendlines(0).DataSelection = CTrendline.enuDataSelection.Low
                oTrendlines(1).StepDir = 1
                oTrendlines(0).StepDir = 1
                oRetBlob.oTLs = oTrendlines
                ' During decoding, oEBTL and oLITL are simply the high and the low line; the
                ' pattern roles are assigned further down from nLIDataSelection.
                oEBTL = oTrendlines(1)
                oLITL = oTrendlines(0)

                ' Range-checks the caller's bars before reading bits, so a bad start, end or form
                ' bar yields Nothing rather than a blob with bHasError set.
                If nStartRec < 0 Or nStartRec >= oDP.NumRec OrElse nEndRec < 0 Or nEndRec >= oDP.NumRec OrElse nFormRec < 0 Or nFormRec >= oDP.NumRec Then
                    Return Nothing
                End If

                oDecoder.OpenBitDecoder(aByte)
                ' Fields are read in EncodeBlob's order, with nStartRec added back to each offset.
                oRetBlob.nLIDataSelection = CType(oDecoder.Decode(1, GetType(Integer)), CTrendline.enuDataSelection)
                oRetBlob.nPivotTerm = CType(oDecoder.Decode(2, GetType(Integer)), enuTerm)
                nNumBits = CInt(oDecoder.Decode(4, GetType(Integer)))
                oRetBlob.nLI = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                oRetBlob.nEB = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                oEBTL.IndexFirstFound = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                oEBTL.IndexLastFound = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                oLITL.IndexFirstFound = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                oLITL.IndexLastFound = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                ' When the break field is absent, the pattern's own end bar stands in as the end.
                If CBool(oDecoder.Decode(1, GetType(Boolean))) Then
                    nEndRec2 = CInt(oDecoder.Decode(nNumBits, GetType(Integer))) + nStartRec
                Else
                    nEndRec2 = nEndRec
                End If
                oDecoder.CloseBitDecoder()

                ' Both lines stop one bar before the break (or before nEndRec) and count as found
                ' at the form bar.
                oEBTL.IndexLastData = nEndRec2 - 1
                oEBTL.IndexFoundAt = nFormRec
                oEBTL.SetTouchingPivots(New Integer() {oEBTL.IndexFirstFound, oEBTL.IndexLastFound})
                CLeastSquares.LinearFit(oDP.ArrHigh(), oEBTL.TouchingPivots, 1, oEBTL.CoefA, oEBTL.CoefB, oEBTL.CorrelationCoef)
                oEBTL.IsValid = True
                oLITL.IndexLastData = nEndRec2 - 1
                oLITL.IndexFoundAt = nFormRec
                oLITL.SetTouchingPivots(New Integer() {oLITL.IndexFirstFound, oLITL.IndexLastFound})
                CLeastSquares.LinearFit(oDP.ArrLow(), oLITL.TouchingPivots, 1, oLITL.CoefA, oLITL.CoefB, oLITL.CorrelationCoef)
                oLITL.IsValid = True
                oRetBlob.nAnchor = nStartRec
                ' The oLITL role goes to oTLs(nLIDataSelection), and oEBTL to the opposite index
                ' from ReverseData, each with its first data bar restored.
                oRetBlob.oLITL = oRetBlob.oTLs(oRetBlob.nLIDataSelection)
                oRetBlob.oLITL.IndexFirstData = oRetBlob.nLI
                oRetBlob.oEBTL = oRetBlob.oTLs(CTrendline.ReverseData(oRetBlob.nLIDataSelection))
                oRetBlob.oEBTL.IndexFirstData = oRetBlob.nEB
                ' Only formed patterns get a break line, picked by the pattern's direction through
                ' SignToData and marked as broken at the decoded end bar.
                If nPatternType = CPatternBase.enuPatternType.enuPatternFormed Then
                    oRetBlob.oBreakTL = oRetBlob.oTLs(CTrendline.SignToData(nPatternDir))
                    oRetBlob.oBreakTL.FoundBreak = True
                    oRetBlob.oBreakTL.IndexBreakBounce = nEndRec2
                End If
                ' Any decoded end or last-pivot index past the data flags the blob, even though it
                ' is still returned.
                oRetBlob.bHasError = oRetBlob.bHasError Or oDecoder.HasError Or nEndRec2 >= oDP.NumRec Or oEBTL.IndexLastFound >= oDP.NumRec Or oLITL.IndexLastFound >= oDP.NumRec
                Return oRetBlob
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Returning True tells the base class to pass earlier results back in; RebuildPatterns turns
    ''' them into the forming list that RunPatterns extends.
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
    ''' Counts the True entries of mabParmIsEditable; with the constructor's flags this is 35.
    ''' </summary>
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim i As Integer, nNumTrue As Integer

                For i = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(i) Then nNumTrue += 1
                Next i

                Return nNumTrue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Default Public Overloads Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Out-of-range indices answer False instead of raising an index error.
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then Return False
                Return mabParmIsEditable(nIndex)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Incremental search: atResults carries earlier results to rebuild and extend. The new set is
    ''' converted from slPatternData by modCommonPattern.GetResults.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim slPatternData As New SortedList, slFormingData As New SortedList

            ' Series of four bars or fewer return Nothing without scanning.
            If oDP.NumRec <= 4 Then Return Nothing

            mnMinPoints = mafParamValue(enuPARMS.enuParmMinPoints)
            mfLSFitR2 = mafParamValue(enuPARMS.enuParmR2)

            RunPatterns(nStartRec, nEndRec, oDP, oIndicatorLib, Nothing, atResults, slPatternData, slFormingData)

            Return modCommonPattern.GetResults(slPatternData)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Full scan of every bar with no earlier results, returning the stored pattern data.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim slPatternData As New SortedList, slFormingData As New SortedList

            If oDP.NumRec <= 4 Then Return Nothing

            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, Nothing, Nothing, slPatternData, slFormingData)

            Return modCommonPattern.GetData(slPatternData)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs a full scan and draws each stored pattern from its in-memory blob, so nothing is
    ''' decoded here. All lines are collected in one CMultiLines and plotted in a single call.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim eEnum As IDictionaryEnumerator, eItem As DictionaryEntry, oBlob As CBlob
            Dim slPatternData As New SortedList, slFormingData As New SortedList, oLines As New CMultiLines

            RunPatterns(0, oDP.NumRec - 1, oDP, oIndicatorLib, oPlot, Nothing, slPatternData, slFormingData)

            Dim sPattern As modCommonPattern.structPatterns, aafHLC As Single()() = {oDP.ArrLow, oDP.ArrHigh}
            eEnum = slPatternData.GetEnumerator()
            While eEnum.MoveNext()
                eItem = CType(eEnum.Current, DictionaryEntry)
                sPattern = CType(eItem.Value, modCommonPattern.structPatterns)
                oBlob = sPattern.oBlob
                ' Each pattern is drawn with its own key range, direction and type, exactly as
                ' PlotSpecificPattern would draw it after decoding.
                DrawPatternLines(oBlob, sPattern.tKey.nStartRec, sPattern.tKey.nEndRec, sPattern.nDirection, sPattern.tKey.nType, oLines, oDP)
            End While

            oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws one stored result: its form bar is found by date, its blob is decoded with the
    ''' current R2 and minimum-points parameters, and its lines are drawn. A missing date, an
    ''' undecodable blob or a flagged blob draws nothing.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oBlob As CBlob, oLines As New CMultiLines
            Dim nFormRec As Integer, aafHLC As Single()() = {oDP.ArrLow(), oDP.ArrHigh()}

            nFormRec = oDP.FindRecordByDate(tResult.dFormDate)
            If nFormRec < 0 Then Return

            mnMinPoints = mafParamValue(enuPARMS.enuParmMinPoints)
            mfLSFitR2 = mafParamValue(enuPARMS.enuParmR2)
            ' DrawPatternLines reads mbDisplayTarget, and RunPatterns is not called on this path,
            ' so the field must be refreshed here.
            mbDisplayTarget = mafParamValue(enuPARMS.enuParmDisplayTarget) <> 0
            oBlob = CBlob.DecodeBlob(tResult.anBlobData, nStartRec, nEndRec, nFormRec, mfLSFitR2, mnMinPoints, tResult.nType, tResult.nDirection, oDP)
            If oBlob Is Nothing OrElse oBlob.bHasError Then Return
            DrawPatternLines(oBlob, nStartRec, nEndRec, tResult.nDirection, tResult.nType, oLines, oDP)

            oLines.PlotPriceMultiLine(manLineColor, manLineStyle, manLineWidth, oPlot)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one pattern's lines to oLines. These are the low line, the high line and the
    ''' close-price midline. A measuring path follows: a level at the midline's middle bar nRMP, a
    ''' vertical from the start bar's opposite-side price to that level, and a vertical at nLI. When
    ''' the target is enabled and fits in the data, a projection to nTarget = nRMP + (nRMP -
    ''' nStartRec) is added.
    ''' </summary>
    Private Sub DrawPatternLines(ByVal oBlob As CBlob, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nDirection As CPatternBase.enuSignalSign, ByVal nType As CPatternBase.enuPatternType, ByRef oLines As CMultiLines, ByVal oDP As CNSDPBase)
        Dim aafHLC As Single()() = {oDP.ArrLow, oDP.ArrHigh}, fEBPrice As Single, fRMPPrice As Single, fLITarget As Single, fHTarget As Single
        Dim nRMP As Integer, eLineStyle As Short, x As Integer, nTarget As Integer
        Dim oLineEB As CTrendline, oLineLI As CTrendline, oLineRMP As CTrendline

        ' A formed pattern takes its break line's data selection (0 or 1) as the line style;
        ' forming patterns use style 2.
        If nType = CPatternBase.enuPatternType.enuPatternFormed Then
            eLineStyle = oBlob.oBreakTL.DataSelection
        Else
            eLineStyle = 2
        End If

        ' oTLs(0), the low line, is drawn first, then oTLs(1), the high line, each from its first
        ' to its last data bar.
        oLineEB = oBlob.oTLs(0)
        oLines.AddNewLine(oLineEB.IndexFirstData, CSng(oLineEB(oLineEB.IndexFirstData)), oLineEB.IndexLastData, CSng(oLineEB(oLineEB.IndexLastData)), eLineStyle, enuBoxStyle.enuBoxStyleNone, oDP)
        oLineEB = Nothing
        oLineRMP = oBlob.oTLs(1)
        oLines.AddNewLine(oLineRMP.IndexFirstData, CSng(oLineRMP(oLineRMP.IndexFirstData)), oLineRMP.IndexLastData, CSng(oLineRMP(oLineRMP.IndexLastData)), eLineStyle, enuBoxStyle.enuBoxStyleNone, oDP)
        oLineRMP = Nothing

        ' Decoded blobs arrive without a midline, so one is fitted on closes from nLI up to one
        ' bar before the break. When there is no break before nEndRec, it ends at nEndRec - 1
        ' instead.
        If oBlob.oMidLine Is Nothing Then
            oBlob.oMidLine = New CTrendline(1.0!, 2)
            oBlob.oMidLine.IndexFirstData = oBlob.nLI
            If oBlob.oBreakTL IsNot Nothing AndAlso oBlob.oBreakTL.IndexBreakBounce < nEndRec Then
                oBlob.oMidLine.IndexLastData = oBlob.oBreakTL.IndexBreakBounce - 1
            Else
                oBlob.oMidLine.IndexLastData = nEndRec - 1
            End If
            oBlob.oMidLine.StepDir = 1
            oBlob.oMidLine.SimpleFit(oDP.ArrClose)
        End If
        oLineLI = oBlob.oMidLine
        oLines.AddNewLine(oLineLI.IndexFirstData, CSng(oLineLI(oLineLI.IndexFirstData)), oLineLI.IndexLastData, CSng(oLineLI(oLineLI.IndexLastData)), _
                                2, enuBoxStyle.enuBoxStyleNone, oDP)
        oLineLI = Nothing

        x = nStartRec
        ' Middle bar of the midline; CInt rounds halves to even, so a first bar of 120 with a
        ' length of 39 gives 139.5 and then 140.
        nRMP = CInt(oBlob.oMidLine.IndexFirstData + oBlob.oMidLine.LengthFromFirstData / 2)
        fLITarget = CSng(oBlob.oMidLine(nRMP))
        ' The start-bar price is taken from the side opposite nLIDataSelection, and the nLI price
        ' from the same side.
        fEBPrice = aafHLC(CTrendline.ReverseData(oBlob.nLIDataSelection))(x)
        fRMPPrice = aafHLC(oBlob.nLIDataSelection)(oBlob.nLI)
        oLines.AddNewLine(x, fLITarget, nRMP, fLITarget, 2, enuBoxStyle.enuBoxStyleNone, oDP)
        oLines.AddNewLine(x, fEBPrice, x, fLITarget, 2, enuBoxStyle.enuBoxStyleNone, oDP)
        oLines.AddNewLine(oBlob.nLI, fLITarget, oBlob.nLI, fRMPPrice, 2, enuBoxStyle.enuBoxStyleNone, oDP)
        ' The target bar mirrors the start bar around nRMP, so with nStartRec = 100 and nRMP = 140
        ' it falls at 180.
        nTarget = nRMP + (nRMP - x)
        If mbDisplayTarget And nTarget < oDP.NumRec Then
            ' A break on the nLI side projects the full height beyond the level, while a break on
            ' the other side projects half of it back. With a level of 50 and a start price of 40,
            ' these give 60 and 45 respectively.
            If CTrendline.SignToData(nDirection) = oBlob.nLIDataSelection Then
                fHTarget = fLITarget + (fLITarget - fEBPrice)
            Else
                fHTarget = fLITarget - (fLITarget - fEBPrice) / 2
            End If
            oLines.AddNewLine(nRMP, fLITarget, nTarget, fLITarget, 2, enuBoxStyle.enuBoxStyleNone, oDP)
            oLines.AddNewLine(nTarget, fLITarget, nTarget, fHTarget, 2, enuBoxStyle.enuBoxStyleNone, oDP)
            ' Short horizontal tick two bars either side of the target bar, clipped to the last
            ' bar.
            oLines.AddNewLine(nTarget - 2, fHTarget, Math.Min(nTarget + 2, oDP.NumRec - 1), fHTarget, 2, enuBoxStyle.enuBoxStyleNone, oDP)
        End If
    End Sub

    ''' <summary>
    ''' Maps the 4-letter pattern code inside a key to a readable name. The letters are, in order,
    ''' the high line's slope code, the low line's slope code, the shape letter (N, W, P or E) and
    ''' the midline's slope code, all as PatternCodeDescriptor builds them.
    ''' </summary>
    Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sDesc As String

                Dim sTerm As String, sPatternCode As String, sAngleCode As String, sTimeCode As String
                ' The key is split back into its parts; only sPatternCode is used.
                ParseThePatternKey(sKey, sTerm, sPatternCode, sAngleCode, sTimeCode)

                Select Case sPatternCode
                    Case "PPNP" : sDesc = "Rising Pennant"
                    Case "PPWP" : sDesc = "Rising Wedge"
                    Case "PPNZ" : sDesc = "Rising Pennant"
                    Case "PPWZ" : sDesc = "Rising Wedge"
                    Case "PPNM" : sDesc = "Rising Pennant"
                    Case "PPWM" : sDesc = "Rising Wedge"
                    Case "PPPP" : sDesc = "Rising Flag"
                    Case "PPPZ" : sDesc = "Rising Flag"
                    Case "PPPM" : sDesc = "Rising Flag"
                    Case "PPEP" : sDesc = "Rising Expanding Triangle"
                    Case "PPEZ" : sDesc = "Rising Expanding Triangle"
                    Case "PPEM" : sDesc = "Rising Expanding Triangle"
                    Case "PZEP" : sDesc = "Expanding Triangle"
                    Case "PZEZ" : sDesc = "Expanding Triangle"
                    Case "PZEM" : sDesc = "Expanding Triangle"
                    Case "ZPNP" : sDesc = "Ascending Triangle"
                    Case "ZPWP" : sDesc = "Ascending Triangle"
                    Case "ZPNZ" : sDesc = "Ascending Triangle"
                    Case "ZPWZ" : sDesc = "Ascending Triangle"
                    Case "ZPNM" : sDesc = "Ascending Triangle"
                    Case "ZPWM" : sDesc = "Ascending Triangle"
                    Case "PMEP" : sDesc = "Rising Expanding Triangle"
                    Case "PMEZ" : sDesc = "Expanding Triangle"
                    Case "PMEM" : sDesc = "Falling Expanding Triangle"
                    Case "ZZPP" : sDesc = "Rectangle"
                    Case "ZZPZ" : sDesc = "Rectangle"
                    Case "ZZPM" : sDesc = "Rectangle"
                    Case "MPNP" : sDesc = "Rising Pennant"
                    Case "MPWP" : sDesc = "Rising Wedge"
                    Case "MPNZ" : sDesc = "Triangle"
                    Case "MPWZ" : sDesc = "Wedge"
                    Case "MPNM" : sDesc = "Falling Pennant"
                    Case "MPWM" : sDesc = "Falling Wedge"
                    Case "MZNP" : sDesc = "Descending Triangle"
                    Case "MZWP" : sDesc = "Descending Triangle"
                    Case "MZNM" : sDesc = "Descending Triangle"
                    Case "MZWM" : sDesc = "Descending Triangle"
                    Case "MZNZ" : sDesc = "Descending Triangle"
                    Case "MZWZ" : sDesc = "Descending Triangle"
                    Case "ZMEM" : sDesc = "Expanding Triangle"
                    Case "ZMEZ" : sDesc = "Expanding Triangle"
                    Case "ZMEP" : sDesc = "Expanding Triangle"
                    Case "MMEP" : sDesc = "Falling Expanding Triangle"
                    Case "MMEZ" : sDesc = "Falling Expanding Triangle"
                    Case "MMEM" : sDesc = "Falling Expanding Triangle"
                    Case "MMPP" : sDesc = "Falling Flag"
                    Case "MMPM" : sDesc = "Falling Flag"
                    Case "MMPZ" : sDesc = "Falling Flag"
                    Case "MMNP" : sDesc = "Falling Pennant"
                    Case "MMWP" : sDesc = "Falling Wedge"
                    Case "MMNZ" : sDesc = "Falling Pennant"
                    Case "MMWZ" : sDesc = "Falling Wedge"
                    Case "MMNM" : sDesc = "Falling Pennant"
                    Case "MMWM" : sDesc = "Falling Wedge"
                    ' Unlisted codes keep the raw code in the text; a forming pattern's code "X"
                    ' ends up here as "Consolidation: X".
                    Case Else : sDesc = "Consolidation: " & sPatternCode
                End Select

                Return sDesc
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the same fixed text for every code; per-pattern names come from PatternDescription.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return "Dummy Description"
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' A single catch-all code is offered, since GetPatternCodeFromKey hands keys back unchanged.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty
        Try
            Return {"All"}
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The key is used as its own code.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return sKey
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for every range; this detector fills its measurements into afMeasurments
    ''' during detection instead.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNativeInfo As String = String.Empty
        Try
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shared driver for all entry points. It loads every parameter into its field first, because
    ''' the helpers read only the fields. It then prepares two data sets, lets RebuildPatterns
    ''' restore prior results, and scans each selected pivot term in turn. The caller's lists are
    ''' replaced, not merged, when the rebuild reports a problem.
    ''' </summary>
    Private Sub RunPatterns(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As IOTSystemPlot, ByVal atResults() As TypePatternResult, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList)
        mnMinPoints = mafParamValue(enuPARMS.enuParmMinPoints)
        mfLSFitR2 = mafParamValue(enuPARMS.enuParmR2)
        mnPivotTerm = mafParamValue(enuPARMS.enuParmPivotTerm)
        mnFindReversals = mafParamValue(enuPARMS.enuParmBreakType)
        mfMinLeadinHeight = mafParamValue(enuPARMS.enuParmMinLeadinHeight)
        mfMaxLeadinHeight = mafParamValue(enuPARMS.enuParmMaxLeadinHeight)
        mnMinLeadinWidth = mafParamValue(enuPARMS.enuParmMinLeadinWidth)
        mnMaxLeadinWidth = mafParamValue(enuPARMS.enuParmMaxLeadinWidth)
        mfMinLeftConsolidationHeight = mafParamValue(enuPARMS.enuParmMinLeftConsolidationHeight)
        mfMaxLeftConsolidationHeight = mafParamValue(enuPARMS.enuParmMaxLeftConsolidationHeight)
        mfMinRightConsolidationHeight = mafParamValue(enuPARMS.enuParmMinRightConsolidationHeight)
        mfMaxRightConsolidationHeight = mafParamValue(enuPARMS.enuParmMaxRightConsolidationHeight)
        mnMinConsolidationWidth = mafParamValue(enuPARMS.enuParmMinConsolidationWidth)
        mnMaxConsolidationWidth = mafParamValue(enuPARMS.enuParmMaxConsolidationWidth)
        mfMaxBreakDistFactor = mafParamValue(enuPARMS.enuParmMaxBreakDistFactor)
        mfMaxCenterLineVariance = mafParamValue(enuPARMS.enuParmMaxCenterLineVariance)
        mfMaxCenterLineSlope = mafParamValue(enuPARMS.enuParmMaxCenterLineSlope)
        mfMaxUpperLineSlope = mafParamValue(enuPARMS.enuParmMaxUpperLineSlope)
        mfMaxLowerLineSlope = mafParamValue(enuPARMS.enuParmmaxLowerLineSlope)
        mfMinAspectRatio = mafParamValue(enuPARMS.enuParmMinAspectRatio)
        mfMaxAspectRatio = mafParamValue(enuPARMS.enuParmMaxAspectRatio)
        mfHorzTargetFactor = mafParamValue(enuPARMS.enuParmHorzTargetFactor)
        mfMinLeadinRatio = mafParamValue(enuPARMS.enuParmMinLeadinRatio)
        mfMaxLeadinRatio = mafParamValue(enuPARMS.enuParmmaxLeadinRatio)
        mfMaxLeadinRetracement = mafParamValue(enuPARMS.enuParmMaxLeadInRetracement)
        mfMaxPatternRetraceFactor = mafParamValue(enuPARMS.enuParmMaxPatternRetraceFactor)
        mfMaxOppositeExtension = mafParamValue(enuPARMS.enuParmMaxOppositeExtension)
        mnMinPatternLength = mafParamValue(enuPARMS.enuParmMinPatternLength)
        mnMaxPatternLength = mafParamValue(enuPARMS.enuParmMaxPatternLength)
        mfCenterlineAllowance = mafParamValue(enuPARMS.enuParmCenterlineAllowance)
        mfAnchorToEBFactor = mafParamValue(enuPARMS.enuParmAnchorToEBFactor)


        mbDisplayTarget = mafParamValue(enuPARMS.enuParmDisplayTarget) <> 0

        nPatternsToReturn = mafParamValue(enuPARMS.enuParmPatterns)
        mfMinWidthRatio = mafParamValue(enuPARMS.enuParmMinWidthRatio)
        mfMaxWidthRatio = mafParamValue(enuPARMS.enuParmmaxWidthRatio)

        Dim eTerm As enuTerm, nBits As Integer
        Dim oTLData As CTrendline.structData, oSTPData As CTrendline.structData

        ' oTLData gets a 14-bar average true range here; its pivots are reinitialised for each
        ' term inside the loop below.
        oTLData = New CTrendline.structData(oDP.ArrLow(), oDP.ArrHigh(), oDP.ArrClose, oDP, False)
        oTLData.InitAverageTrueRange(14, oIndicatorLib)

        ' A second data set keeps short-term pivots fixed, and GetAvgPivotSwing reads them
        ' whatever term is being scanned.
        oSTPData = New CTrendline.structData(oDP.ArrLow(), oDP.ArrHigh(), oDP.ArrClose, oDP, False)
        oSTPData.InitPivotPoints(enuTerm.enuTermShort, oIndicatorLib)
        oSTPData.InitAverageTrueRange(14, oIndicatorLib)

        ' If any prior result failed to rebuild or decode, all prior results are dropped and the
        ' scan starts with empty lists; the lists are ByRef, so the caller sees the new ones.
        If RebuildPatterns(atResults, slPatternData, slFormingData, oTLData) Then
            atResults = Nothing
            slPatternData = New SortedList
            slFormingData = New SortedList
        End If

        ' nBits doubles as eTerm steps by one. With mnPivotTerm = 5 (binary 101), the first and
        ' third terms counted from enuTermShort are scanned and the second is skipped.
        nBits = 1
        eTerm = enuTerm.enuTermShort
        While eTerm <= enuTerm.enuTermLong
            If (mnPivotTerm And nBits) Then
                oTLData.InitPivotPoints(eTerm, oIndicatorLib)
                PatternConsolidations(nStartRec, nEndRec, oTLData, oSTPData, slPatternData, slFormingData)
            End If
            nBits <<= 1
            eTerm += 1
        End While
        slPatternData.TrimToSize()
    End Sub

    ''' <summary>
    ''' Per-term pass: forming patterns carried over from earlier results are extended first, then
    ''' new pivots are scanned. A pattern first found in this pass is extended inside
    ''' FindNewPatterns, not here.
    ''' </summary>
    Private Sub PatternConsolidations(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oTLData As CTrendline.structData, ByVal oSTPData As CTrendline.structData, ByRef slPatternData As SortedList, _
                              ByRef slFormingData As SortedList)
        Dim eItem As DictionaryEntry, fAPS As Single, oBlob As CBlob

        ' One fAPS, taken at the last bar on the Low side, serves every carried-over pattern in
        ' this pass.
        If slFormingData.Count > 0 Then
            fAPS = CTrendline.GetAvgPivotSwing(oSTPData, oTLData.NumRec, CTrendline.enuDataSelection.Low, mnAPSPeriod)
            For Each eItem In slFormingData
                oBlob = CType(eItem.Value, modCommonPattern.structPatterns).oBlob
                ' Only blobs found under the current pivot term are extended, so each carried-over
                ' pattern is handled in exactly one term pass.
                If oBlob.nPivotTerm = oTLData.nPivotTerm Then Call ExtendPattern(oTLData, CType(eItem.Value, modCommonPattern.structPatterns), slPatternData, fAPS)
            Next eItem
        End If
        Call FindNewPatterns(nStartRec, nEndRec, oTLData, oSTPData, slPatternData)
    End Sub

    ''' <summary>
    ''' Walks pivots from nStartRec onwards. For each pivot it builds a fresh blob with an empty
    ''' high and low line and a measurement array. A pivot that passes TestConstraints without
    ''' breaking is then extended forward as a forming candidate.
    ''' </summary>
    Private Sub FindNewPatterns(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oTLData As CTrendline.structData, ByVal oSTPData As CTrendline.structData, ByRef slPatternData As SortedList)
        Dim nPivotRec As Integer = -1, eDataSelection As CTrendline.enuDataSelection, fAPS As Single, nPivotZZNdx As Integer
        Dim sPattern As modCommonPattern.structPatterns, oBlob As CBlob

        nPivotZZNdx = nStartRec
        ' GetNextPivot returns the pivot bar in nPivotRec and, in nPivotZZNdx, the bar later used
        ' as IndexFoundAt and as the pattern's form bar.
        While CTrendline.GetNextPivot(oTLData, eDataSelection, nPivotRec, nPivotZZNdx)
            ' Pivots before the requested range are skipped but still advance the walk.
            If nPivotRec < nStartRec Then Continue While

            ' A new CBlob and measurement array per pivot keep candidates from sharing line
            ' objects, because sPattern itself is reused across iterations.
            oBlob = New CBlob
            sPattern.oBlob = oBlob
            ReDim oBlob.oTLs(1)
            oBlob.oTLs(0) = New CTrendline(mfLSFitR2, mnMinPoints)
            oBlob.oTLs(1) = New CTrendline(mfLSFitR2, mnMinPoints)
            oBlob.oTLs(1).DataSelection = CTrendline.enuDataSelection.High
            oBlob.oTLs(0).DataSelection = CTrendline.enuDataSelection.Low
            oBlob.oTLs(1).StepDir = 1
            oBlob.oTLs(0).StepDir = 1
            ' fAPS is measured at the pivot bar on the pivot's own side and feeds the slope and
            ' aspect calculations.
            fAPS = CTrendline.GetAvgPivotSwing(oSTPData, nPivotRec, eDataSelection, mnAPSPeriod)
            ReDim sPattern.afMeasurments(enuMEAS.enuNumMeasurements - 1)
            If TestConstraints(oTLData, nPivotRec, nPivotZZNdx, sPattern, slPatternData, fAPS) Then ExtendPattern(oTLData, sPattern, slPatternData, fAPS)
        End While
    End Sub

    ''' <summary>
    ''' Checks whether a pattern starts at this pivot. It returns True only for an unbroken
    ''' candidate that should be extended. A candidate whose line already broke by the form bar is
    ''' tested and stored here, and False is returned either way. Every rule failure also returns
    ''' False, with partial measurements left in tPattern.
    ''' </summary>
    Private Function TestConstraints(ByVal oTLData As CTrendline.structData, ByVal nPivotRec As Integer, ByVal nPivotZZNdx As Integer, ByRef tPattern As modCommonPattern.structPatterns, _
                                     ByRef slPatternData As SortedList, ByVal fAPS As Single) As Boolean
        Dim aSameSidePivots() As Integer, nTL1ToBreak As Integer, nTL2ToBreak As Integer
        Dim fDX As Double, fDY As Double
        Dim fY1 As Single, fAPSY As Single, nStartData As Integer
        Dim fCenterLineSlope As Single
        Dim oBlob As CBlob = tPattern.oBlob
        Dim oFarTL As CTrendline
        Dim oTL1 As CTrendline = oBlob.oTLs(1), oTL2 As CTrendline = oBlob.oTLs(0)

        oTL1.IndexFoundAt = nPivotZZNdx
        ' Each line is fitted backwards from the pivot until the R2 fit fails; either line failing
        ' to produce a valid fit rejects the pivot.
        oTL1.ReverseFitPivots(CTrendline.enuStopCondition.StopAtR2Failure, nPivotRec, oTLData, True)
        If oTL1.IsValid = False Then Return False
        oTL2.IndexFoundAt = nPivotZZNdx
        oTL2.ReverseFitPivots(CTrendline.enuStopCondition.StopAtR2Failure, nPivotRec, oTLData, True)
        If oTL2.IsValid = False Then Return False
        ' The confirmation bar serves as both form bar and provisional end bar until a break or
        ' extension moves them.
        tPattern.nFormRec = nPivotZZNdx
        tPattern.tKey.nEndRec = nPivotZZNdx
        aSameSidePivots = {oTL2.IndexFirstFound, oTL1.IndexFirstFound}
        ' Each line is cut back to its last found pivot before the backward extension, so that
        ' extension starts from pivots only.
        oTL1.IndexLastData = oTL1.IndexLastFound
        oTL1.ReduceDataNBars(oTLData)
        oTL1.IndexFoundAt = oTL1.IndexLastFound
        oTL2.IndexLastData = oTL2.IndexLastFound
        oTL2.ReduceDataNBars(oTLData)
        oTL2.IndexFoundAt = oTL2.IndexLastFound
        ' The backward search reaches at most the average pivot span of the two lines times the
        ' break-distance factor. For example, spans of 20 and 30 bars with factor 1 let it look 25
        ' bars before IndexFirstData.
        oTL1.IndexLastSearchBar = oTL1.IndexFirstData - MaxLengthTillBreak(oTL1, oTL2, mfMaxBreakDistFactor)
        oTL1.ExtendToBreak(CTrendline.enuExtendConstraint.SimpleReverseExtension, CTrendline.enuExtendStop.StopAtBreak, oTLData)
        oTL2.IndexLastSearchBar = oTL2.IndexFirstData - MaxLengthTillBreak(oTL2, oTL1, mfMaxBreakDistFactor)
        oTL2.ExtendToBreak(CTrendline.enuExtendConstraint.SimpleReverseExtension, CTrendline.enuExtendStop.StopAtBreak, oTLData)
        ' Exactly one line must break when extended backwards; Xor is False both when neither
        ' breaks and when both do.
        If (oTL1.FoundReverseBreak Xor oTL2.FoundReverseBreak) = False Then Return False
        ' The line that broke backwards becomes oEBTL and the other oLITL; these are references
        ' into oTLs, not copies.
        If oTL2.FoundReverseBreak Then
            oBlob.oEBTL = oTL2
            oBlob.oLITL = oTL1

        Else
            oBlob.oEBTL = oTL1
            oBlob.oLITL = oTL2
        End If
        oBlob.nEB = oBlob.oEBTL.IndexFirstData
        oBlob.nLIDataSelection = oBlob.oLITL.DataSelection
        ' nLI is the earliest pivot of the oLITL line, read by its data selection.
        oBlob.nLI = aSameSidePivots(oBlob.nLIDataSelection)
        oBlob.nPivotTerm = oTLData.nPivotTerm
        ' Requires nEB <= nLI <= the first found pivot of oEBTL, so the backward break lies before
        ' nLI and nLI before the first pivot of the line that broke.
        If oBlob.oEBTL.IndexFirstData > oBlob.nLI OrElse oBlob.nLI > oBlob.oEBTL.IndexFirstFound Then Return False
        ' The line whose last pivot is later gives nStartData, the right-hand point of the
        ' centerline slope below.
        oFarTL = IIf(oTL1.IndexLastFound > oTL2.IndexLastFound, oTL1, oTL2)
        nStartData = oFarTL.IndexLastFound

        ' The form bar is passed as the right-hand bar; -1 means no earlier pivot met GetAnchors'
        ' rules, and the pivot is rejected.
        oBlob.nAnchor = GetAnchors(oBlob.nLI, oBlob.nEB, tPattern.nFormRec, oBlob.oEBTL, oBlob.oLITL, oFarTL, oBlob.oTLs, oTLData, tPattern)
        If oBlob.nAnchor = -1 Then Return False
        tPattern.tKey.nStartRec = oBlob.nAnchor

        tPattern.afMeasurments(enuMEAS.Leadin_Width) = oBlob.nLI - oBlob.nAnchor

        ' Both lines are now extended forward, but only up to the form bar, so any break found
        ' here is already known when the pattern is confirmed.
        oTL1.IndexLastSearchBar = tPattern.nFormRec
        oTL1.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, CTrendline.enuExtendStop.StopAtBreak, oTLData)

        oTL2.IndexLastSearchBar = tPattern.nFormRec
        oTL2.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, CTrendline.enuExtendStop.StopAtBreak, oTLData)

        nTL1ToBreak = oBlob.nLI
        fY1 = AvgValue(oTL1, oTL2, oBlob.nLI)
        nTL2ToBreak = Math.Max(oTL1.IndexLastData, oTL2.IndexLastData)
        fAPSY = AvgValue(oTL1, oTL2, nStartData)
        ' PointSlope returns intercept then slope, as PerpendicularRatio's use shows, so fDY
        ' receives the slope and fDX the intercept.
        CLeastSquares.PointSlope(nTL1ToBreak, fY1, nTL2ToBreak, fAPSY, fDX, fDY, 0.0!)
        tPattern.afMeasurments(enuMEAS.Upperline_Slope) = LineSlopeInDegrees(APSSlope(nTL1ToBreak, oTL1(nTL1ToBreak), nTL2ToBreak, oTL1(nTL2ToBreak), fAPS))
        tPattern.afMeasurments(enuMEAS.Lowerline_Slope) = LineSlopeInDegrees(APSSlope(nTL1ToBreak, oTL2(nTL1ToBreak), nTL2ToBreak, oTL2(nTL2ToBreak), fAPS))
        ' The centerline slope is normalised against oTLData before comparison, and its absolute
        ' value must not exceed the maximum.
        fCenterLineSlope = NormalizedSlope(oTLData, fDY)
        tPattern.afMeasurments(enuMEAS.Centerline_Slope) = fCenterLineSlope
        If Math.Abs(fCenterLineSlope) > mfMaxCenterLineSlope Then Return False
        ' Each boundary's rise per bar between nLI and the later end bar is normalised and limited
        ' the same way, upper then lower.
        fCenterLineSlope = NormalizedSlope(oTLData, (oTL1(nTL2ToBreak) - oTL1(nTL1ToBreak)) / (nTL2ToBreak - nTL1ToBreak))
        tPattern.afMeasurments(enuMEAS.Upperline_Slope) = fCenterLineSlope
        If Math.Abs(fCenterLineSlope) > mfMaxUpperLineSlope Then Return False
        fCenterLineSlope = NormalizedSlope(oTLData, (oTL2(nTL2ToBreak) - oTL2(nTL1ToBreak)) / (nTL2ToBreak - nTL1ToBreak))
        tPattern.afMeasurments(enuMEAS.Lowerline_Slope) = fCenterLineSlope
        If Math.Abs(fCenterLineSlope) > mfMaxLowerLineSlope Then Return False

        ' The aspect ratio from PerpendicularRatio is stored and must lie inclusively between the
        ' minimum and maximum.
        fCenterLineSlope = PerpendicularRatio(oTL1, oTL2, oBlob.nEB, fAPS)
        ReDim Preserve tPattern.afMeasurments(enuMEAS.enuNumMeasurements - 1)
        tPattern.afMeasurments(enuMEAS.Aspect_Ratio) = fCenterLineSlope
        If fCenterLineSlope < mfMinAspectRatio Or fCenterLineSlope > mfMaxAspectRatio Then Return False

        ' A break found by the form bar makes the pattern formed at once. Two breaks reject it,
        ' and one break ends the other line at the same bar before the final tests.
        If oTL1.FoundBreak OrElse oTL2.FoundBreak Then
            If oTL1.FoundBreak And oTL2.FoundBreak Then Return False
            oBlob.oBreakTL = IIf(oTL1.FoundBreak, oTL1, oTL2)
            oBlob.oTLs(CTrendline.ReverseData(oBlob.oBreakTL.DataSelection)).IndexLastData = oBlob.oBreakTL.IndexLastData

            tPattern.tKey.nType = CPatternBase.enuPatternType.enuPatternFormed
            tPattern.tKey.nEndRec = tPattern.nFormRec

            ' Expired patterns are not recorded on this path (False); a pass is stored by
            ' DumpPattern, but False is still returned so FindNewPatterns does not extend it
            ' again.
            If PerformFinalTests(False, oTLData, tPattern, slPatternData) Then Call DumpPattern(tPattern, oTLData, slPatternData)
            Return False
        End If

        ' Both lines now count as found at the form bar, the point from which ExtendPattern
        ' searches forward.
        oTL1.IndexFoundAt = tPattern.nFormRec
        oTL2.IndexFoundAt = tPattern.nFormRec

        Return True
    End Function

    ''' <summary>
    ''' Searches earlier pivots on oEBTL's data side, starting from nLI, for the pattern's start
    ''' bar. The first candidate that passes every rule wins. It returns that bar, or -1 when a rule
    ''' ends the search first. Heights, widths and ratios are written into tPattern.afMeasurments
    ''' along the way, including on failure.
    ''' </summary>
    Private Function GetAnchors(ByVal nLI As Integer, ByVal nEB As Integer, ByVal nRMP As Integer, ByRef oEBTL As CTrendline, ByRef oLITL As CTrendline, ByRef oRMPTL As CTrendline, _
                              ByRef oTLs() As CTrendline, ByVal oTLData As CTrendline.structData, ByRef tPattern As modCommonPattern.structPatterns) As Integer
        Dim anPivots() As Integer, aEBData() As Single, aLIData() As Single, aRMPData() As Single, i As Integer, nTL1 As Integer, nTL1Ndx As Integer, eTL1P1Sel As CTrendline.enuDataSelection
        Dim fR1Top As Single, fR1Bot As Single, nLIEBHeight As Single

        Dim nDataSign As Integer
        Dim fMinP1P2Diff As Single, fP1P2Ratio As Single, fLeadinHeight As Single
        Dim fEBHeight As Single, fRMPHeight As Single, fDY As Single
        Dim nAnchor As Integer, nLastLIPivot As Integer, fAnchorHeight As Single
        Dim nSpacing As Integer, fRecent As Single, fTestSimple As Single, fAnchorPrice As Single
        Dim nOldStartRec As Integer, nNonPivot As Integer, nLeadinWidth As Integer, fRecentHeight As Single
        Dim oCTL1 As CTrendline, oCTL2 As CTrendline

        anPivots = oTLData.Pivots.PivotFoundAt(oEBTL.DataSelection)
        aEBData = oTLData.ArrData(oEBTL.DataSelection)
        aLIData = oTLData.ArrData(oLITL.DataSelection)
        aRMPData = oTLData.ArrData(oRMPTL.DataSelection)
        nDataSign = oLITL.DataSign
        oCTL1 = oTLs(1)
        oCTL2 = oTLs(0)
        nAnchor = -1
        nLastLIPivot = nLI
        nOldStartRec = -1
        fMinP1P2Diff = Single.MaxValue * nDataSign
        fRecent = aLIData(nLI)

        ' The wider gap between the two lines, at nLI or at nRMP, is the denominator of the
        ' retracement ratio.
        nLIEBHeight = Math.Max(YDist(CSng(oLITL(nLI)), CSng(oEBTL(nLI))), YDist(CSng(oLITL(nRMP)), CSng(oEBTL(nRMP))))

        ' Left and right heights are the line gap as a percentage of the oLITL value, taken at nLI
        ' and at nRMP; a zero line value leaves them at 0.
        If CSng(oLITL(nLI)) <> 0 Then
            fLeadinHeight = YDist(CSng(oLITL(nLI)), CSng(oEBTL(nLI))) / CSng(oLITL(nLI)) * 100
            tPattern.afMeasurments(enuMEAS.Left_Consolidation_Height) = fLeadinHeight
        End If
        If CSng(oLITL(nRMP)) <> 0 Then
            fRMPHeight = YDist(CSng(oLITL(nRMP)), CSng(oEBTL(nRMP))) / CSng(oLITL(nRMP)) * 100
            tPattern.afMeasurments(enuMEAS.Right_Consolidation_Height) = fRMPHeight
        End If
        ' Consolidation width in bars from nLI to nRMP; nRMP = 150 and nLI = 120 give 30.
        fDY = Math.Abs(nRMP - nLI)
        tPattern.afMeasurments(enuMEAS.Consolidation_Width) = fDY
        i = nLI
        ' Each pass takes the next earlier candidate i from GetPrevSameSidePivot, and that
        ' candidate's price on oEBTL's side becomes fAnchorHeight.
        While CTrendline.GetPrevSameSidePivot(nLI, i, nNonPivot, oTLData, oEBTL.DataSelection)
            nLastLIPivot = i
            fAnchorHeight = aEBData(nLastLIPivot)
            nSpacing = XDist(nLastLIPivot, nLI)
            fEBHeight = YDist(fAnchorHeight, aLIData(nLI))

            nTL1 = nLastLIPivot
            nTL1Ndx = nLastLIPivot
            ' Moves nTL1 forward to the first pivot after the candidate that lies on the other
            ' side; running out of pivots ends the whole search.
            Do
                If Not CTrendline.GetNextPivot(oTLData, eTL1P1Sel, nTL1, nTL1Ndx) Then Exit While
            Loop While eTL1P1Sel = oEBTL.DataSelection
            ' fRecent keeps the most extreme oLITL-side price among those opposite pivots, in the
            ' direction given by DataSign.
            If (fRecent - aLIData(nTL1)) * nDataSign > 0 Then
                fRecent = aLIData(nTL1)
            End If

            ' From the second candidate on, when the opposite pivot lies before the previous
            ' candidate, the retracement percentage is checked. The largest value seen is kept as
            ' the measurement.
            If nTL1 < nOldStartRec Then
                fP1P2Ratio = YDist(aLIData(nTL1), fMinP1P2Diff) / nLIEBHeight * 100
                tPattern.afMeasurments(enuMEAS.Leadin_Retracement) = Math.Max(fP1P2Ratio, tPattern.afMeasurments(enuMEAS.Leadin_Retracement))
                If fP1P2Ratio > mfMaxLeadinRetracement Then Exit While
            End If
            ' These bounds do not change between candidates, so if they fail the search ends on
            ' its first pass.
            If fLeadinHeight > mfMaxLeftConsolidationHeight Or fLeadinHeight < mfMinLeftConsolidationHeight _
                Or fRMPHeight > mfMaxRightConsolidationHeight Or fRMPHeight < mfMinRightConsolidationHeight _
                Or fDY > mnMaxConsolidationWidth Or fDY < mnMinConsolidationWidth Then Exit While

            ' The break type is judged by oRMPTL, the line at the pattern's right end, as
            ' AngleDescriptor codes it: the LI line (Xor Low) is a break, the EB line (Xor High) a
            ' reversal.
            If Not (((oLITL.DataSelection Xor oRMPTL.DataSelection) = CTrendline.enuDataSelection.High And mnFindReversals <> CTrendline.enuExtendStop.StopAtBreak) _
                OrElse ((oLITL.DataSelection Xor oRMPTL.DataSelection) = CTrendline.enuDataSelection.Low And mnFindReversals <> CTrendline.enuExtendStop.StopAtBounce)) Then Exit While
            ' From the second candidate on, the search stops once a candidate lies beyond fRecent
            ' in the DataSign direction.
            If nOldStartRec <> -1 Then
                If (fAnchorHeight - fRecent) * nDataSign > 0 Then Exit While
            End If
            ' The search also stops once the opposite pivot extends beyond the price at nLI.
            If (aLIData(nTL1) - aLIData(nLI)) * nDataSign > 0 Then Exit While
            ' Only a candidate at least as extreme as all earlier ones is evaluated further;
            ' others are passed over and the search goes back one pivot.
            If (fAnchorHeight - fMinP1P2Diff) * nDataSign <= 0 Then
                fMinP1P2Diff = fAnchorHeight
                fP1P2Ratio = YDist(fAnchorHeight, CSng(oEBTL(nEB))) / fEBHeight
                ' The candidate must lie before nEB, and nRMP must not exceed nLI + (1 + factor) *
                ' spacing; with nLI = 120, a spacing of 20 and factor 0.5, nRMP may reach 150.
                If nEB > nLastLIPivot AndAlso Not (nRMP > nLI + (1 + mfHorzTargetFactor) * nSpacing) Then
                    fP1P2Ratio = fEBHeight / nLIEBHeight
                    tPattern.afMeasurments(enuMEAS.Leadin_Ratio) = fP1P2Ratio
                    If Not (fP1P2Ratio > mfMaxLeadinRatio Or fP1P2Ratio < mfMinLeadinRatio) Then
                        ' Pattern length is the candidate's spacing plus the oLITL length and must
                        ' stay within the length limits.
                        fP1P2Ratio = nSpacing + oLITL.LengthFromFirstData
                        tPattern.afMeasurments(enuMEAS.Pattern_Length) = fP1P2Ratio
                        If fP1P2Ratio > mnMaxPatternLength Or fP1P2Ratio < mnMinPatternLength Then Exit While

                        fR1Top = Math.Max(oCTL1(nLI), oCTL1(nRMP))
                        fR1Bot = Math.Min(oCTL2(nLI), oCTL2(nRMP))

                        fP1P2Ratio = YDist(fR1Top, aLIData(nLI)) / fEBHeight
                        fTestSimple = YDist(fR1Bot, aLIData(nLI)) / fEBHeight

                        nAnchor = nLastLIPivot
                        If nAnchor < 0 Then Exit While
                        ' Lead-in height is the percentage move from the close at the anchor to
                        ' the price at nLI; for example, 90 against a close of 100 gives 11.1. A
                        ' zero price at nLI skips the test.
                        If aLIData(nLI) <> 0 Then
                            fAnchorPrice = Math.Abs((aLIData(nLI) - oTLData.oDP.Close(nAnchor)) / aLIData(nLI)) * 100
                            If fAnchorPrice > mfMaxLeadinHeight Or fAnchorPrice < mfMinLeadinHeight Then
                                nAnchor = -1
                                Exit While
                            End If
                        End If
                        ' Width ratio divides the consolidation width by the lead-in width, so 30
                        ' over 20 gives 1.5. A zero lead-in width leaves the ratio at 0.
                        nLeadinWidth = Math.Abs(nLI - nAnchor)
                        If nLeadinWidth <> 0 Then
                            fRecentHeight = fDY / nLeadinWidth
                        End If
                        If nLeadinWidth > mnMaxLeadinWidth Or nLeadinWidth < mnMinLeadinWidth _
                        Or fRecentHeight > mfMaxWidthRatio Or fRecentHeight < mfMinWidthRatio Then
                            nAnchor = -1
                            Exit While
                        End If
                        ' The first candidate to pass every test is accepted.
                        Exit While
                    End If
                End If
            End If
            ' Remembers this candidate so the next pass can run the retracement test.
            nOldStartRec = nLastLIPivot
        End While


        ' The lead-in measurements are overwritten only for an accepted anchor.
        If nAnchor >= 0 Then
            tPattern.afMeasurments(enuMEAS.Leadin_Width) = nLeadinWidth
            tPattern.afMeasurments(enuMEAS.Width_Ratio) = fRecentHeight
            tPattern.afMeasurments(enuMEAS.Leadin_Height) = fAnchorPrice
        End If

        Return nAnchor
    End Function

    ''' <summary>
    ''' Extends an unbroken candidate until both lines expire, or until one breaks. The earliest
    ''' line event is handled first. A bounce refits its line and re-extends it. The finished
    ''' pattern is then classed as formed or forming, its anchor is rechecked, and it is stored
    ''' after the final tests.
    ''' </summary>
    Private Sub ExtendPattern(ByVal oTLData As CTrendline.structData, ByRef tPattern As modCommonPattern.structPatterns, ByRef slPatternData As SortedList, ByVal fAPS As Single)
        Dim bEBDone As Boolean, bLIDone As Boolean, oEBTL As CTrendline, oLITL As CTrendline
        Dim oBlob As CBlob = tPattern.oBlob
        Dim fValue As Single

        ' Here oLITL is always the high line and oEBTL the low line, whatever roles the blob gives
        ' them.
        oLITL = oBlob.oTLs(1)
        oEBTL = oBlob.oTLs(0)

        ' Both flags start True so each line is extended once before any event is judged.
        bLIDone = True
        bEBDone = True
        While bLIDone Or bEBDone
            If bLIDone Then
                ' The forward search runs from the current end bar for the average pivot span
                ' times the break-distance factor, stopping at the first break or bounce.
                oLITL.IndexLastSearchBar = tPattern.tKey.nEndRec + MaxLengthTillBreak(oLITL, oEBTL, mfMaxBreakDistFactor)
                oLITL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, CTrendline.enuExtendStop.StopAtBreakOrBounce, oTLData)
                bLIDone = False
            End If
            If bEBDone Then
                oEBTL.IndexLastSearchBar = tPattern.tKey.nEndRec + MaxLengthTillBreak(oEBTL, oLITL, mfMaxBreakDistFactor)
                oEBTL.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, CTrendline.enuExtendStop.StopAtBreakOrBounce, oTLData)
                bEBDone = False
            End If
            ' When both lines expire, the pattern is closed at the low line's search limit and
            ' nothing is stored.
            If oEBTL.Type = CPatternBase.enuPatternType.enuPatternExpired AndAlso oLITL.Type = CPatternBase.enuPatternType.enuPatternExpired Then
                ExpirePattern(oEBTL.IndexLastSearchBar, tPattern, oTLData, slPatternData)
                Exit Sub
            End If
            ' The event at the earlier bar is handled first, and a tie goes to the high line when
            ' it has formed. A bounce (True) re-extends that line on the next pass, as does a line
            ' whose search ended before the other's and has not formed. Otherwise, when there is
            ' no break, the other line's event is handled too.
            If oLITL.IndexBreakBounce < oEBTL.IndexBreakBounce OrElse (oLITL.IndexBreakBounce = oEBTL.IndexBreakBounce AndAlso oLITL.Type = CPatternBase.enuPatternType.enuPatternFormed) Then
                bLIDone = DoTrendlineEvent(oLITL, oEBTL, tPattern, oTLData, slPatternData)
                If oLITL.IndexLastSearchBar < oEBTL.IndexLastSearchBar AndAlso oLITL.Type <> CPatternBase.enuPatternType.enuPatternFormed Then
                    bLIDone = True
                ElseIf oLITL.FoundBreak = False And bLIDone = False Then
                    bEBDone = DoTrendlineEvent(oEBTL, oLITL, tPattern, oTLData, slPatternData)
                End If
            ElseIf oEBTL.Type <> CPatternBase.enuPatternType.enuPatternForming Then
                bEBDone = DoTrendlineEvent(oEBTL, oLITL, tPattern, oTLData, slPatternData)
                If oEBTL.IndexLastSearchBar < oLITL.IndexLastSearchBar AndAlso oEBTL.Type <> CPatternBase.enuPatternType.enuPatternFormed Then
                    bEBDone = True
                ElseIf oEBTL.FoundBreak = False And bEBDone = False Then
                    bLIDone = DoTrendlineEvent(oLITL, oEBTL, tPattern, oTLData, slPatternData)
                End If
            End If
        End While
        ' The aspect ratio is recomputed on the extended lines and must stay within bounds, or the
        ' pattern is dropped without storage.
        fValue = PerpendicularRatio(oLITL, oEBTL, oBlob.nEB, fAPS)
        ReDim Preserve tPattern.afMeasurments(enuMEAS.enuNumMeasurements - 1)
        tPattern.afMeasurments(enuMEAS.Aspect_Ratio) = fValue
        If fValue < mfMinAspectRatio Or fValue > mfMaxAspectRatio Then Exit Sub

        ' Formed: the anchor is recomputed with the break line's end as the right-hand bar. If it
        ' moved, FindExpiredAnchors walks forward bar by bar to the new one, and a -1 anchor drops
        ' the pattern.
        If oBlob.oBreakTL IsNot Nothing And (oEBTL.Type = CPatternBase.enuPatternType.enuPatternFormed OrElse oLITL.Type = CPatternBase.enuPatternType.enuPatternFormed) Then
            oBlob.nAnchor = GetAnchors(oBlob.nLI, oBlob.nEB, oBlob.oBreakTL.IndexLastData, oBlob.oEBTL, oBlob.oLITL, oBlob.oBreakTL, oBlob.oTLs, oTLData, tPattern)
            If tPattern.tKey.nStartRec <> oBlob.nAnchor Then
                FindExpiredAnchors(tPattern, oBlob.nLI, oBlob.nEB, oBlob.oBreakTL.IndexLastData, oBlob.oEBTL, oBlob.oLITL, oBlob.oBreakTL, oBlob.oTLs, oTLData, slPatternData)
                If oBlob.nAnchor = -1 Then Exit Sub
                tPattern.tKey.nStartRec = oBlob.nAnchor
            End If
            tPattern.tKey.nType = CPatternBase.enuPatternType.enuPatternFormed
        Else
            ' Forming: the end becomes the last bar and the anchor is rechecked against it in the
            ' same way.
            tPattern.tKey.nEndRec = oTLData.NumRec - 1
            tPattern.tKey.nType = CPatternBase.enuPatternType.enuPatternForming
            oBlob.nAnchor = GetAnchors(oBlob.nLI, oBlob.nEB, oTLData.NumRec - 1, oBlob.oEBTL, oBlob.oLITL, oBlob.oLITL, oBlob.oTLs, oTLData, tPattern)
            If tPattern.tKey.nStartRec <> oBlob.nAnchor Then
                FindExpiredAnchors(tPattern, oBlob.nLI, oBlob.nEB, oTLData.NumRec - 1, oBlob.oEBTL, oBlob.oLITL, oBlob.oLITL, oBlob.oTLs, oTLData, slPatternData)
                If oBlob.nAnchor = -1 Then Exit Sub
                tPattern.tKey.nStartRec = oBlob.nAnchor
            End If
        End If

        ' The key includes start, end and type, so a pattern already stored with the same key is
        ' not stored twice.
        If slPatternData.Contains(tPattern.tKey) Then Exit Sub    'We already displayed this pattern.
        If PerformFinalTests(True, oTLData, tPattern, slPatternData) Then Call DumpPattern(tPattern, oTLData, slPatternData)
    End Sub

    ''' <summary>
    ''' Last checks before storing; patterns that are not formed pass unchanged. For formed
    ''' patterns, each rule below may record the pattern as expired at the break bar before it
    ''' returns False. For most rules this happens only when bDrawExpiredPatterns is True.
    ''' </summary>
    Private Function PerformFinalTests(ByVal bDrawExpiredPatterns As Boolean, ByVal oTLData As CTrendline.structData, ByRef tPattern As modCommonPattern.structPatterns, ByRef slPatternData As SortedList) As Boolean
        Dim aSameSide() As Single, aOppSide() As Single, aOppSidePivots() As Integer
        Dim testTL1Bot As Single, testTL1Top As Single, testTL2Bot As Single, testTL2Top As Single
        Dim fErr As Single, nTL1Value As Single, nTL2Value As Single, nCompleteDuration As Integer
        Dim fLIPrice As Single, fLeadinHeight As Single, fBreakValueOppTL As Single, oEBTL As CTrendline, oLITL As CTrendline
        Dim oBlob As CBlob = tPattern.oBlob
        Dim fBreakValue1 As Single

        oLITL = oBlob.oTLs(1)
        oEBTL = oBlob.oTLs(0)
        If tPattern.tKey.nType <> CPatternBase.enuPatternType.enuPatternFormed Then Return True

        ' The break must not come too early. With a start-to-nLI duration of 20 bars and factor
        ' 0.5, a break before nLI + 10 fails.
        nCompleteDuration = XDist(oBlob.nAnchor, oBlob.nLI)
        If oBlob.nLI + ((1 - mfHorzTargetFactor) * nCompleteDuration) > oBlob.oBreakTL.IndexBreakBounce Then
            If bDrawExpiredPatterns Then ExpirePattern(oBlob.oBreakTL.IndexBreakBounce, tPattern, oTLData, slPatternData)
            Return False
        End If
        ' A key already stored fails without expiring anything.
        If slPatternData.Contains(tPattern.tKey) Then Return False
        aOppSide = oTLData.ArrData(CTrendline.ReverseData(oBlob.nLIDataSelection))
        aSameSide = oTLData.ArrData(oBlob.nLIDataSelection)
        fLIPrice = aSameSide(oBlob.nLI)
        fBreakValue1 = oBlob.oLITL(oBlob.oBreakTL.IndexLastData)
        fLeadinHeight = YDist(aOppSide(tPattern.tKey.nStartRec), fLIPrice)
        ' Only an oLITL value beyond the nLI price, in its DataSign direction, counts as opposite
        ' extension; it must not exceed the lead-in height times the allowed factor.
        If (fBreakValue1 - fLIPrice) * oBlob.oLITL.DataSign <= 0 Then
            fBreakValueOppTL = 0.0!
        Else
            fBreakValueOppTL = YDist(fLIPrice, fBreakValue1)
        End If
        If fBreakValueOppTL > fLeadinHeight * mfMaxOppositeExtension Then Return False

        ' The close-price midline from nLI to the break line's end is fitted here and kept on the
        ' blob for drawing.
        oBlob.oMidLine = New CTrendline(1.0!, 2)
        oBlob.oMidLine.IndexFirstData = oBlob.nLI
        oBlob.oMidLine.IndexLastData = oBlob.oBreakTL.IndexLastData
        oBlob.oMidLine.StepDir = 1
        oBlob.oMidLine.SimpleFit(oTLData.ArrClose)

        ' The midline is compared with the channel at the break line's first and last data bars.
        aOppSidePivots = {oBlob.oBreakTL.IndexFirstData, oBlob.oBreakTL.IndexLastData}

        nTL1Value = oBlob.oMidLine(aOppSidePivots(0))
        nTL2Value = oBlob.oMidLine(aOppSidePivots(1))
        ' At each bar the channel middle is the mean of the high and low lines, and the allowed
        ' band is half their gap times the allowance. Lines at 110 and 100 with allowance 0.5 give
        ' a middle of 105 and a band of 2.5.
        testTL1Bot = (oBlob.oTLs(1)(aOppSidePivots(0)) - oBlob.oTLs(0)(aOppSidePivots(0))) * mfCenterlineAllowance * 0.5
        testTL1Top = (oBlob.oTLs(1)(aOppSidePivots(0)) + oBlob.oTLs(0)(aOppSidePivots(0))) / 2
        testTL2Bot = (oBlob.oTLs(1)(aOppSidePivots(1)) - oBlob.oTLs(0)(aOppSidePivots(1))) * mfCenterlineAllowance * 0.5
        testTL2Top = (oBlob.oTLs(1)(aOppSidePivots(1)) + oBlob.oTLs(0)(aOppSidePivots(1))) / 2
        ' Variance averages the midline's distance from the middle over the band at both bars and
        ' must not exceed the maximum.
        fErr = (YDist(nTL1Value, testTL1Top) / testTL1Bot + YDist(nTL2Value, testTL2Top) / testTL2Bot) / 2
        tPattern.afMeasurments(enuMEAS.Centerline_Variance) = fErr
        If fErr > mfMaxCenterLineVariance Then
            ExpirePattern(oBlob.oBreakTL.IndexBreakBounce, tPattern, oTLData, slPatternData)
            Return False
        End If
        ' Each midline value must also lie inside its band, for example from 102.5 to 107.5 in the
        ' case above.
        If Not (testTL1Top - testTL1Bot <= nTL1Value And nTL1Value <= testTL1Top + testTL1Bot) _
        OrElse Not (testTL2Top - testTL2Bot <= nTL2Value And nTL2Value <= testTL2Top + testTL2Bot) Then
            If bDrawExpiredPatterns Then ExpirePattern(oBlob.oBreakTL.IndexBreakBounce, tPattern, oTLData, slPatternData)
            Return False
        End If
        ' The close at the end bar must be on the break side of the break line; a close back
        ' inside fails.
        If (oTLData.ArrClose(tPattern.tKey.nEndRec) - oBlob.oBreakTL(tPattern.tKey.nEndRec)) * oBlob.oBreakTL.DataSign < 0 Then
            If bDrawExpiredPatterns Then ExpirePattern(oBlob.oBreakTL.IndexBreakBounce, tPattern, oTLData, slPatternData)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies one line's forward event to the pattern. On a break, the line becomes the break line
    ''' and the end bar moves to the break, with the opposite line refitted to pivots up to that
    ''' bar. On a bounce it returns True so the caller re-extends the line, and otherwise it returns
    ''' False.
    ''' </summary>
    Private Function DoTrendlineEvent(ByVal oTL As CTrendline, ByRef oTLOpp As CTrendline, ByRef tPattern As modCommonPattern.structPatterns, ByVal oTLData As CTrendline.structData, _
                                      ByRef slPatternData As SortedList) As Boolean
        Dim bRet As Boolean
        Dim oBlob As CBlob = tPattern.oBlob

        If oTL.FoundBreak Then
            oBlob.oBreakTL = oTL
            tPattern.tKey.nEndRec = oTL.IndexBreakBounce
            ' If the opposite line used pivots after the break bar, it is cut back to its latest
            ' pivot as of the break bar and extended again, stopping at a break. Its last pivot
            ' then no longer lies after the pattern's end.
            If oTLOpp.IndexLastFound > oTL.IndexBreakBounce Then
                oTLOpp.IndexFoundAt = tPattern.nFormRec
                oTLOpp.IndexLastSearchBar = oTL.IndexBreakBounce
                Dim nNewIndexLastFound As Integer = oTLData.Pivots.PivotFoundAt(oTLOpp.DataSelection)(oTL.IndexBreakBounce)
                oTLOpp.IndexLastFound = nNewIndexLastFound
                oTLOpp.IndexLastData = nNewIndexLastFound
                oTLOpp.ReduceDataNBars(oTLData)
                oTLOpp.ExtendToBreak(CTrendline.enuExtendConstraint.FitTheBreak, CTrendline.enuExtendStop.StopAtBreak, oTLData)
            End If
            ' Both lines end at the same bar as the break line.
            oTLOpp.IndexLastData = oTL.IndexLastData
        ElseIf oTL.FoundBounce Then
            bRet = True
            ' When the bounce replaced the line, the earlier version is swapped into oTLs just
            ' long enough to expire the pattern one bar before the bounce. The pattern then
            ' re-forms at the bounce bar.
            If oTL.ExpiredLine IsNot Nothing Then
                With tPattern
                    oBlob.oTLs(oTL.DataSelection) = oTL.ExpiredLine
                    ExpirePattern(oTL.IndexBreakBounce - 1, tPattern, oTLData, slPatternData)
                    oBlob.oTLs(oTL.DataSelection) = oTL
                    tPattern.nFormRec = oTL.IndexBreakBounce
                End With
            Else
                ' Otherwise the line simply counts as found at the bounce bar.
                oTL.IndexFoundAt = oTL.IndexBreakBounce
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Walks every bar from the form bar to nRMP and recomputes the anchor at each. When it
    ''' changes, the pattern up to the previous bar is expired and the new anchor and form bar are
    ''' adopted. A -1 anchor stops the walk.
    ''' </summary>
    Private Function FindExpiredAnchors(ByRef tPattern As modCommonPattern.structPatterns, ByVal nLI As Integer, ByVal nEB As Integer, ByVal nRMP As Integer, ByRef oEBTL As CTrendline, ByRef oLITL As CTrendline, ByRef oRMPTL As CTrendline, _
                                ByRef oTLs() As CTrendline, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList) As Integer
        Dim nAnchor As Integer, i As Integer

        For i = tPattern.nFormRec To nRMP
            nAnchor = GetAnchors(nLI, nEB, i, oEBTL, oLITL, oRMPTL, oTLs, oTLData, tPattern)
            If nAnchor <> tPattern.tKey.nStartRec Then
                ExpirePattern(i - 1, tPattern, oTLData, slPatternData)
                If nAnchor = -1 Then Exit Function
                tPattern.tKey.nStartRec = nAnchor
                tPattern.nFormRec = i
            End If
        Next i
    End Function

    Private Sub ExpirePattern(ByVal nEndRec As Integer, ByRef tPattern As modCommonPattern.structPatterns, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList)

    End Sub

    ''' <summary>
    ''' Finishes a pattern and adds it to slPatternData. Order matters: the codes need oBreakTL and
    ''' the type, the description needs the key built from those codes, and the blob is encoded
    ''' against the final start and end bars.
    ''' </summary>
    Private Sub DumpPattern(ByRef tPattern As modCommonPattern.structPatterns, ByVal oTLData As CTrendline.structData, ByRef slPatternData As SortedList)
        Dim oBlob As CBlob = tPattern.oBlob

        ' Direction is the break line's DataSign, and 0 for a forming pattern without a break
        ' line.
        If oBlob.oBreakTL IsNot Nothing Then
            tPattern.nDirection = oBlob.oBreakTL.DataSign
        Else
            tPattern.nDirection = 0
        End If
        tPattern.sSlopeCode = AngleDescriptor(tPattern)
        tPattern.sTimeCode = LeadInDescriptor(tPattern, oTLData)
        tPattern.sPatternCode = PatternCodeDescriptor(tPattern)
        tPattern.afMeasurments(enuMEAS.Pivot_Term) = oTLData.nPivotTerm
        ' Records the configured minimum, not a count of the pivots actually touched.
        tPattern.afMeasurments(enuMEAS.Num_Pivots) = mnMinPoints
        tPattern.nTerm = oTLData.nPivotTerm
        tPattern.sPatternKey = MakePatternKey(tPattern.nTerm, tPattern.sPatternCode, tPattern.sSlopeCode, tPattern.sTimeCode)
        tPattern.sDescription = PatternDescription(tPattern.sPatternKey)
        tPattern.sPatternName = msName
        ' A blob that cannot be encoded leaves anBlobData as Nothing and sets bHasError; the
        ' pattern is still passed on.
        tPattern.anBlobData = oBlob.EncodeBlob(tPattern.tKey.nStartRec, tPattern.tKey.nEndRec)
        ' AddNewPattern receives the Patterns parameter, which decides which pattern types are
        ' returned.
        Call AddNewPattern(tPattern, slPatternData, oTLData.oDP, nPatternsToReturn)
    End Sub

    ''' <summary>
    ''' Break-type letter: "C" when the break line has the same data selection as oLITL (Xor 0), "R"
    ''' when it is the opposite one (Xor 1), and "X" with measurement -1 for forming patterns.
    ''' </summary>
    Private Function AngleDescriptor(ByRef tPattern As modCommonPattern.structPatterns) As String
        Dim sAngle As String, asDS() As String = {"C", "R"}
        Dim oBlob As CBlob = tPattern.oBlob

        If tPattern.tKey.nType = CPatternBase.enuPatternType.enuPatternFormed Then
            sAngle = asDS(oBlob.nLIDataSelection Xor oBlob.oBreakTL.DataSelection)
            tPattern.afMeasurments(enuMEAS.Break_Type) = oBlob.nLIDataSelection Xor oBlob.oBreakTL.DataSelection
        Else
            sAngle = "X"
            tPattern.afMeasurments(enuMEAS.Break_Type) = -1
        End If

        Return sAngle
    End Function

    ''' <summary>
    ''' Time code: the distance from the start bar's oEBTL-side price to the nLI price of the oLITL
    ''' side, over the larger high-low range at nLI or at the end bar. The result is doubled and
    ''' rounded, so a ratio of 3 becomes "6".
    ''' </summary>
    Private Function LeadInDescriptor(ByRef tPattern As modCommonPattern.structPatterns, ByVal oTLData As CTrendline.structData) As String
        Dim aCloseHigh() As Single, aCloseLow() As Single, fAvgPrice As Single, fLeadInRatio As Single
        Dim fLeadinWidth As Single, oBlob As CBlob = tPattern.oBlob

        aCloseHigh = oTLData.ArrData(oBlob.oEBTL.DataSelection)
        aCloseLow = oTLData.ArrData(oBlob.oLITL.DataSelection)
        fAvgPrice = Math.Max(YDist(oTLData.ArrData(1)(oBlob.nLI), oTLData.ArrData(0)(oBlob.nLI)), YDist(oTLData.ArrData(1)(tPattern.tKey.nEndRec), oTLData.ArrData(0)(tPattern.tKey.nEndRec)))
        fLeadinWidth = YDist(aCloseHigh(tPattern.tKey.nStartRec), aCloseLow(oBlob.nLI))
        If fAvgPrice <> 0 Then fLeadInRatio = fLeadinWidth / fAvgPrice
        ' Ratios above 16384, or a zero range, are capped at 16384, giving "32768".
        If fLeadInRatio > 16384.0! Or fAvgPrice = 0.0! Then fLeadInRatio = 16384.0!
        ' Math.Round rounds halves to even, so a ratio of 1.25 becomes 2.5 and then "2".
        Return CStr(CInt(Math.Round(fLeadInRatio * 2)))
    End Function

    ''' <summary>
    ''' Builds the 4-letter code: the high line's slope letter, the low line's slope letter, a shape
    ''' letter and the midline's slope letter. Forming patterns get "X".
    ''' </summary>
    Private Function PatternCodeDescriptor(ByRef tPattern As modCommonPattern.structPatterns) As String
        Dim sPatternCode As String = Nothing, i1 As Integer, i2 As Integer, i3 As Integer, sAngle As String, sAngle1 As String, sAngle2 As String
        Dim fCross As Single
        Dim oBlob As CBlob = tPattern.oBlob

        If tPattern.tKey.nType <> CPatternBase.enuPatternType.enuPatternFormed Then Return "X"
        ' Integer slope classes for the high (i1) and low (i2) lines; the letters come back
        ' through the ByRef strings.
        i1 = LineSlopeAsIntegerDescriptor(oBlob.oTLs(1).CoefB, sAngle1)
        i2 = LineSlopeAsIntegerDescriptor(oBlob.oTLs(0).CoefB, sAngle2)
        LineSlopeAsIntegerDescriptor(oBlob.oMidLine.CoefB, sAngle)


        ' Extrapolate the trendlines on the opportunity side until they cross. This will define the boundaries of the pattern
        If i1 < i2 Then
            Dim fA0 As Double = oBlob.oTLs(0).CoefA
            Dim fB0 As Double = oBlob.oTLs(0).CoefB
            Dim fA1 As Double = oBlob.oTLs(1).CoefA
            Dim fB1 As Double = oBlob.oTLs(1).CoefB
            ' The crossing bar solves A1 + B1x = A0 + B0x; equal slopes give 0, and bars past
            ' 32768 are capped.
            fCross = IIf(fB0 - fB1 = 0, 0, Math.Round((fA1 - fA0) / (fB0 - fB1)))
            If fCross > 32768 Then fCross = 32768
            ' i3 is the number of bars from the break to the crossing.
            i3 = CInt(fCross) - oBlob.oBreakTL.IndexBreakBounce
            If oBlob.oBreakTL.LengthFromFirstData <> 0 AndAlso (i3 / oBlob.oBreakTL.LengthFromFirstData) <= 0.5 Then
                sPatternCode &= "N"
            Else
                sPatternCode &= "W"
            End If
        Else
            ' When the first condition does not hold, equal slope classes give "P" and unequal
            ' ones "E".
            If i1 = i2 Then
                sPatternCode &= "P"
            Else
                sPatternCode &= "E"
            End If
        End If


        PatternCodeDescriptor = sAngle1 & sAngle2 & sPatternCode & sAngle
    End Function

    ''' <summary>
    ''' Midpoint of the two lines at one bar.
    ''' </summary>
    Private Shared Function AvgValue(ByVal oUpperTL As CTrendline, ByVal oLowerTL As CTrendline, ByVal nNdx As Integer) As Single
        Return (oUpperTL(nNdx) + oLowerTL(nNdx)) / 2
    End Function

    ''' <summary>
    ''' Search reach for a break: the mean first-to-last pivot span of the two lines, times
    ''' fMaxDist, rounded.
    ''' </summary>
    Private Shared Function MaxLengthTillBreak(ByVal oTestTL As CTrendline, ByVal oOppTL As CTrendline, ByVal fMaxDist As Single) As Integer
        Dim fLength As Single
        fLength = (oTestTL.LengthFirstFoundLastFound + oOppTL.LengthFirstFoundLastFound) / 2.0!
        Return CInt(Math.Round(fLength * fMaxDist))
    End Function

    ''' <summary>
    ''' Channel height per bar of length. A centerline joins the line midpoints at nEB and at the
    ''' later end bar. A perpendicular is dropped at its middle bar, and it is intersected with both
    ''' lines. The height between those crossings goes through APSY with fAPS and is divided by the
    ''' bar count, so nEB = 100 and an end at 140 divide by 40.
    ''' </summary>
    Private Function PerpendicularRatio(ByVal oUpperTL As CTrendline, ByVal oLowerTL As CTrendline, ByVal nEB As Integer, ByVal fAPS As Single) As Single
        Dim nLength As Single, fPin As Single, fPinY As Single, fF1 As Single, fF2 As Single, fPerpSlope As Single
        Dim fIntercept As Double, fSlope As Double, x As Double, fUpperNdx As Double
        Dim fUpperY As Single, fAPin As Single, fLowerY As Single, fHeight As Single
        Dim nEndStart As Integer, nEndNdx As Integer

        nEndStart = nEB
        ' The later of the two lines' last data bars closes the centerline.
        nEndNdx = Math.Max(oUpperTL.IndexLastData, oLowerTL.IndexLastData)
        nLength = nEndNdx - nEndStart

        fF1 = AvgValue(oUpperTL, oLowerTL, nEB)
        fF2 = AvgValue(oUpperTL, oLowerTL, nEndNdx)
        CLeastSquares.PointSlope(nEndStart, fF1, nEndNdx, fF2, fIntercept, fSlope, 0.0!)

        fPin = (nEndStart + nEndNdx) / 2
        fPinY = fIntercept + fSlope * fPin

        ' The perpendicular slope is -1/slope in price-per-bar units; a flat centerline gives a
        ' very steep perpendicular, because the tangent of pi/2 is large but finite.
        fPerpSlope = Math.Tan(Math.Atan(fSlope) + Math.PI / 2)
        ' This PointSlope overload returns the perpendicular's intercept through the pin point,
        ' which the next lines use as x.
        x = CLeastSquares.PointSlope(fPin, fPinY, fPerpSlope, 0.0#, 0.0#, 0.0!)

        ' Solving x + p*t = A + B*t gives t = (x - A)/(B - p) for each line, then the price on the
        ' perpendicular at t.
        fUpperNdx = (x - oUpperTL.CoefA) / (oUpperTL.CoefB - fPerpSlope)
        fUpperY = x + fPerpSlope * fUpperNdx
        fAPin = (x - oLowerTL.CoefA) / (oLowerTL.CoefB - fPerpSlope)
        fLowerY = x + fPerpSlope * fAPin
        fHeight = APSY(fLowerY, fUpperY, fAPS)
        Return fHeight / nLength
    End Function

    ''' <summary>
    ''' Restores prior results into the lists. Forming patterns go to slFormingData for extension,
    ''' and all others go to slPatternData, with duplicate keys skipped. It returns True when any
    ''' entry fails to rebuild, fails to decode or carries bHasError, and RunPatterns then discards
    ''' them all.
    ''' </summary>
    Private Function RebuildPatterns(ByVal atResults() As TypePatternResult, ByRef slPatternData As SortedList, ByRef slFormingData As SortedList, ByVal oData As CTrendline.structData) As Boolean
        Dim i As Integer, tPattern As modCommonPattern.structPatterns

        ' Without prior results, nothing is restored and the scan starts clean.
        If atResults Is Nothing Then Return False

        For i = 0 To atResults.Length - 1
            RebuildPatterns = RebuildPatterns Or tPattern.RebuildPattern(atResults(i), oData.oDP)
            ' The start, end and form bars passed to DecodeBlob are read from tPattern after
            ' RebuildPattern has run on it. R2 and minimum points come from the fields RunPatterns
            ' has already loaded.
            tPattern.oBlob = CBlob.DecodeBlob(atResults(i).anBlobData, tPattern.tKey.nStartRec, tPattern.tKey.nEndRec, tPattern.nFormRec, mfLSFitR2, mnMinPoints, atResults(i).nType, atResults(i).nDirection, oData.oDP)
            If tPattern.oBlob IsNot Nothing Then
                RebuildPatterns = RebuildPatterns Or CType(tPattern.oBlob, CBlob).bHasError
                ' Only forming patterns can still be extended, so only they go to the list that
                ' PatternConsolidations walks.
                If tPattern.tKey.nType = enuPatternType.enuPatternForming Then
                    If slFormingData.Contains(tPattern.tKey) = False Then
                        slFormingData.Add(tPattern.tKey, tPattern)
                    End If
                Else
                    If slPatternData.Contains(tPattern.tKey) = False Then
                        slPatternData.Add(tPattern.tKey, tPattern)
                    End If
                End If

            Else
                RebuildPatterns = True
            End If
        Next i
    End Function
End Class
