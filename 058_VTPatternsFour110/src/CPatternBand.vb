Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Common body of this library's band patterns (channels, ranges and scallops): a run of bars
''' whose bodies keep to a band, ended by the first close beyond it. Each pattern says which runs
''' form its band (BandFits); this class scans the bars, keeps the longest run ending in each
''' breakout, and lists and draws the results. Parameters 0 to 2 of every band pattern are the band
''' size in ATRs and the minimum and maximum run length in bars.
''' </summary>
Public MustInherit Class CPatternBand
    Inherits CPatternBase

    Protected mabParmIsEditable() As Boolean

    Private ReadOnly masCodes(), masCodeNames() As String

    ''' <summary>
    ''' The pattern codes with their names, in the order of the sub-pattern numbers BandFits hands
    ''' back.
    ''' </summary>
    Protected Sub New(ByVal asCodes() As String, ByVal asCodeNames() As String)
        masCodes = asCodes
        masCodeNames = asCodeNames
    End Sub

    ''' <summary>
    ''' True when the bodies of bars nStartRec to nEndRec - 1 form this pattern's band. The lines
    ''' are given at nStartRec and at nEndRec; a close at nEndRec above the upper line is a long
    ''' breakout and one below the lower line a short one. nSubPattern indexes the codes.
    ''' </summary>
    Protected MustOverride Function BandFits(ByVal oDP As CNSDPBase, ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                             ByRef fLowStart As Single, ByRef fLowEnd As Single, ByRef fHighStart As Single, ByRef fHighEnd As Single, ByRef nSubPattern As Integer) As Boolean

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sStack As String = String.Empty
        Try
            If mafParamValue(2) < mafParamValue(1) Then
                sErrorDescription = "Max Length can't be smaller than Min Length!"
                Return False
            End If
            For nIndex As Integer = 0 To mnNumParameters - 1
                If mafParamValue(nIndex) <= 0 Then
                    sErrorDescription = "Not all parameters are set!"
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Return masCodes
    End Function

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sStack As String = String.Empty
        Try
            Dim nIndex As Integer = Array.IndexOf(masCodes, sCode)
            If nIndex >= 0 Then Return masCodeNames(nIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sTerm As String = Nothing, sCode As String = Nothing, sSlopeCode As String = Nothing, sTimeCode As String = Nothing
        ParseThePatternKey(sKey, sTerm, sCode, sSlopeCode, sTimeCode)
        Return sCode
    End Function

    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then Return False
            Return mabParmIsEditable(nIndex)
        End Get
    End Property

    ''' <summary>
    ''' Each end bar is tested as the breakout of the longest run before it that forms the band.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sStack As String = String.Empty
        Dim atFound() As TypePatternResult = Nothing
        Dim nFound As Integer
        Dim fLowStart, fLowEnd, fHighStart, fHighEnd As Single
        Dim nSubPattern As Integer
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing
            Dim afOpen() As Single = oDP.ArrOpen()
            Dim afClose() As Single = oDP.ArrClose()
            Dim nMinLength As Integer = CInt(mafParamValue(1))

            For nEnd As Integer = Math.Max(nStartRec, nMinLength) To Math.Min(nEndRec, oDP.NumRec - 1)
                For nLength As Integer = Math.Min(CInt(mafParamValue(2)), nEnd) To nMinLength Step -1
                    If BandFits(oDP, afOpen, afClose, nEnd - nLength, nEnd, fLowStart, fLowEnd, fHighStart, fHighEnd, nSubPattern) Then
                        If afClose(nEnd) > fHighEnd Then
                            AddPattern(atFound, nFound, oDP, nEnd - nLength, nEnd, enuSignalSign.enuLong, nSubPattern, fHighEnd - fLowEnd)
                        ElseIf afClose(nEnd) < fLowEnd Then
                            AddPattern(atFound, nFound, oDP, nEnd - nLength, nEnd, enuSignalSign.enuShort, nSubPattern, fHighEnd - fLowEnd)
                        End If
                        Exit For
                    End If
                Next nLength
            Next nEnd

            Return atFound
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The run starts at nStartRec, forms on the bar before the breakout and ends on it. Terms
    ''' follow the run length as in the other patterns: up to 16 bars short, 33 or more long.
    ''' </summary>
    Private Sub AddPattern(ByRef atResults() As TypePatternResult, ByRef nNumPatterns As Integer, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nBreakRec As Integer, _
                           ByVal nDirection As enuSignalSign, ByVal nSubPattern As Integer, ByVal fHeight As Single)
        Dim nLength As Integer = nBreakRec - nStartRec
        Dim nTerm As enuTerm = CType(IIf(nLength <= 16, enuTerm.enuTermShort, IIf(nLength >= 33, enuTerm.enuTermLong, enuTerm.enuTermMedium)), enuTerm)
        Dim fATR As Single = oDP.ATR(nBreakRec - 1)

        ReDim Preserve atResults(nNumPatterns)
        With atResults(nNumPatterns)
            ReDim .afMeasurements(NumMeasurements - 1)
            .sPatternName = msName
            .dStartDate = oDP.Date(nStartRec)
            .dFormDate = oDP.Date(nBreakRec - 1)
            .dEndDate = oDP.Date(nBreakRec)
            .nDirection = nDirection
            .nType = enuPatternType.enuPatternFormed
            .nTerm = nTerm
            .afMeasurements(0) = nLength
            .afMeasurements(1) = CSng(IIf(fATR > 0, fHeight / fATR, 0))
            .sPatternKey = MakePatternKey(nTerm, masCodes(nSubPattern), CStr(CInt(nLength / 5)), CStr(Math.Min(CInt(.afMeasurements(1)), 9)))
            .sDescription = PatternDescriptionFromCode(masCodes(nSubPattern))
            .bCPRM3 = CPRM3
        End With
        nNumPatterns += 1
    End Sub

    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sStack As String = String.Empty
        Dim sTerm As String = Nothing
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return Nothing
            Dim atResults() As TypePatternResult = FindPatterns(oDP, oIndicatorLib, Nothing, 0, oDP.NumRec - 1)
            If atResults Is Nothing Then Return Nothing

            Dim atData(atResults.Length - 1) As TypePatternData
            For nIndex As Integer = 0 To atResults.Length - 1
                With atData(nIndex)
                    .nStartRec = oDP.FindRecordByDate(atResults(nIndex).dStartDate)
                    .dStartDate = atResults(nIndex).dStartDate
                    .nEndRec = oDP.FindRecordByDate(atResults(nIndex).dEndDate)
                    .dEndDate = atResults(nIndex).dEndDate
                    .nDirection = atResults(nIndex).nDirection
                    .nTerm = atResults(nIndex).nTerm
                    .nType = atResults(nIndex).nType
                    ParseThePatternKey(atResults(nIndex).sPatternKey, sTerm, .sPatternCode, .sSlopeCode, .sTimeCode)
                End With
            Next
            Return atData
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sStack As String = String.Empty
        Dim tResult As TypePatternResult
        Try
            Dim atData() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)
            If atData Is Nothing Then Exit Sub
            For Each tData As TypePatternData In atData
                tResult = New TypePatternResult
                tResult.nDirection = tData.nDirection
                PlotSpecificPattern(oDP, oIndicatorLib, oPlot, tResult, tData.nStartRec, tData.nEndRec)
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the band's two lines from the start of the run to the breakout bar, in the colour of
    ''' the breakout's direction.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sStack As String = String.Empty
        Dim fLowStart, fLowEnd, fHighStart, fHighEnd As Single
        Dim nSubPattern As Integer
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
            If Not BandFits(oDP, oDP.ArrOpen(), oDP.ArrClose(), nStartRec, nEndRec, fLowStart, fLowEnd, fHighStart, fHighEnd, nSubPattern) Then Exit Sub
            Dim nColor As Integer = CInt(IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0))
            oPlot.PlotPriceLine(nStartRec, fLowStart, nEndRec, fLowEnd, manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))
            oPlot.PlotPriceLine(nStartRec, fHighStart, nEndRec, fHighEnd, manLineColor(nColor), manLineStyle(nColor), manLineWidth(nColor))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' As the other patterns of this library, band patterns give no signal measurements of their
    ''' own.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Return Nothing
    End Function

    ''' <summary>
    ''' Least-squares line through the closes of bars nStartRec to nEndRec - 1 (with its r² in
    ''' fCorrelation), widened to take in every body: fLow and fHigh are the lowest and highest
    ''' offsets of the bodies from the line.
    ''' </summary>
    Protected Shared Sub FitBand(ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                 ByRef fCoefA As Double, ByRef fCoefB As Double, ByRef fCorrelation As Single, ByRef fLow As Single, ByRef fHigh As Single)
        CLeastSquares.LinearFit(afClose, nStartRec, nEndRec - 1, fCoefA, fCoefB, fCorrelation)
        fLow = Single.MaxValue : fHigh = Single.MinValue
        For nRec As Integer = nStartRec To nEndRec - 1
            Dim fLine As Single = CSng(CLeastSquares.Value(fCoefA, fCoefB, nRec))
            fLow = Math.Min(fLow, Math.Min(afOpen(nRec), afClose(nRec)) - fLine)
            fHigh = Math.Max(fHigh, Math.Max(afOpen(nRec), afClose(nRec)) - fLine)
        Next
    End Sub

End Class
