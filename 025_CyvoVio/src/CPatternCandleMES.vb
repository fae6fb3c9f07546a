Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternCandleMES
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Morning and Evening Star", "MES", "Morning star (bullish) and evening star (bearish). Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub


#Region "Public Properties and Methods"

    ''' <summary>
    ''' Validate user defined values for all parameters.
    ''' This should be called after any user interface is used to change
    ''' parameters.
    ''' </summary>
    ''' <param name="sErrorDescription">Message to display to user about
    ''' invalid parameter.</param>
    ''' <returns>true if valid.</returns>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Starting from False means that if an exception is logged below, the function still
        ' reports invalid parameters.
        ValidParameters = False

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' Both parameters must be strictly positive. A zero or negative value in either one
            ' fails validation. And evaluates both comparisons.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
            Else
                'return false for failing the validation, along with a description for the user
                sErrorDescription = "Not all parameters are set!"
                Return False
            End If

            ' Leaving here keeps the True set above as the return value.
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Get the unique key from the Pattern description
    ''' </summary>
    ''' <param name="sKey">Unique key for pattern</param>
    ''' <value>Description</value>
    ''' <returns>The full pattern description. The unique key is created
    ''' from the description.</returns>
    Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                ' The description is looked up from the key alone.
                PatternDescription = modPatternUtils.GetDescription(sKey)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Get the description based solely on the code.
    ''' </summary>
    ''' <param name="sCode">Code for pattern.</param>
    ''' <returns>Description that matches code.</returns>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' The same text is returned for any code.
            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Get all pattern codes, or if pattern has no separate codes then get all descriptions.
    ''' If a pattern has no uniquely defined codes or names (and instead there is only a 
    ''' default code) then return "All".
    ''' </summary>
    ''' <returns>All pattern codes, or if pattern has no separate codes then return Description.</returns>
    ''' <remarks>If pattern has no uniquely defined codes or names (and instead there is only a 
    ''' default code) then return "All".</remarks>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' This pattern has no sub-codes, so the list always holds the single entry "All".
            GetAllPatternCodes = New String() {"All"}

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Get the code from the Pattern Key. For example the key might
    ''' be "Reversal at 50 day MA" but the code might be "50 day MA".
    ''' If pattern is implemented as its own code (no sub names) then this
    ''' should behave same as "PatternCodeFromName".
    ''' </summary>
    ''' <param name="sKey">Unique key for pattern</param>
    ''' <returns>Code for pattern.</returns>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' The key is returned unchanged as the code, because this pattern has no sub-names.
            GetPatternCodeFromKey = sKey

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Find instances of this pattern, between nStartRec and nEndRec
    ''' of data.
    ''' </summary>
    ''' <param name="oDP">Data Provider to process.</param>
    ''' <param name="oIndicatorLib">Indicator library.</param>
    ''' <param name="atPrevResults">List of patterns, or null if none
    ''' quite yet. Multiple patterns can call this function to add to 
    ''' the list.</param>
    ''' <param name="nStartRec">First record to search.</param>
    ''' <param name="nEndRec">Last record to search.</param>
    ''' <returns>Incremental list of TypePatternResults.  These are ALWAYS
    ''' in the order of nEndRec, so can use merge sort.</returns>
    Public Overrides Function FindPatterns( _
    ByVal oDP As CNSDPBase, _
    ByVal oIndicatorLib As CIndicatorLibBase, _
    ByVal atPrevResults() As TypePatternResult, _
    ByVal nStartRec As Integer, _
    ByVal nEndRec As Integer) As TypePatternResult()

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nSignalSign As enuDirection()
            Dim anBarNum As Integer()
            Dim anPnFBarNum As Integer()
            Dim aoBoxes() As CPNFBox
            Dim aoColumns() As CPNFColumn
            Dim aoPnFCalculationParams(0 To 3) As Single
            Dim nPnFCalculationModel As Integer
            Dim nPnFBarSizeModel As Integer
            Dim apnfData As Single()()
            Dim nNumPatterns As Integer
            Dim atPatternData As TypePatternData() = Nothing
            Dim atPatternResults As TypePatternResult() = Nothing

            ' The calculation reads these four slots by position: model type, the first parameter,
            ' the second parameter and the bar count. Keep the order.
            aoPnFCalculationParams(0) = 2
            aoPnFCalculationParams(1) = mafParamValue(0)
            ' CInt rounds half to even before the value is stored back as Single. For example, 2.5
            ' becomes 2 and 3.5 becomes 4.
            aoPnFCalculationParams(2) = CInt(mafParamValue(1))
            aoPnFCalculationParams(3) = mnNumBarsToRun


            Dim oTBODP As COTDPBase
            ' oDP must really be a COTDPBase, because ArrTBO and GetDPCalculation are only reached
            ' through that type.
            oTBODP = oDP
            Dim oCalculations As CCalculationsBase
            oCalculations = oTBODP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, _
                enuTerm.enuTermShort, aoPnFCalculationParams)

            oCalculations.PointAndFigureData(aoColumns, nPnFBarSizeModel, aoBoxes, nPnFCalculationModel, apnfData)
            ' If both returned models are zero, no patterns are searched and the caller gets
            ' Nothing.
            If nPnFBarSizeModel = 0 And nPnFCalculationModel = 0 Then
                Return Nothing
            End If
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Return Nothing
            End If

            ' Point-and-figure columns are mapped onto bars from record 0, not from nStartRec, so
            ' the direction data covers every bar before the search window too.
            PnFToBar(nSignalSign, anPnFBarNum, anBarNum, aoColumns, aoBoxes, 0, nEndRec)
            Dim nRecP1 As Integer
            ' The scan starts at record 5 or later so that nRecP1 - 5 never indexes below zero.
            ' Math.Max overrides any smaller nStartRec the caller passes.
            For nRecP1 = Math.Max(nStartRec, 5) To nEndRec
                ' Only five-bar windows where ArrTBO rises by at most 5 are scanned, which skips
                ' stretches with large time gaps. For example, 100 at nRecP1 - 5 and 105 at nRecP1
                ' passes, while 106 is skipped.
                If oTBODP.ArrTBO(nRecP1) - oTBODP.ArrTBO(nRecP1 - 5) <= 5 Then
                    ' The price arrays are fetched again for every record that passes the gap
                    ' check.
                    Dim afOpen As Single() = oDP.ArrOpen()
                    Dim afClose As Single() = oDP.ArrClose()
                    Dim afHigh As Single() = oDP.ArrHigh()
                    Dim afLow As Single() = oDP.ArrLow()
                    Dim fCloseInTermsOfRange As Single
                    Dim fOpenInTermsOfRange As Single
                    Dim fBodyInTermsOfRange As Single
                    Dim fRangeOfCloseOfBar3InTermsOfBar2 As Single
                    Dim fRangeOfCloseOfBar2InTermsOfBar3 As Single
                    Dim fRangeOfCloseOfBar1InTermsOfBar2 As Single
                    Dim fRangeOfCloseOfBar2InTermsOfBar1 As Single
                    Dim fRangeOfBar1InTermsOfBar2 As Single
                    Dim fRangeOfBar2InTermsOfBar3 As Single
                    Dim fRangeOfBar2InTermsOfBar1 As Single
                    Dim fRangeOfBar3InTermsOfBar2 As Single
                    ' The measurement outputs are matched by position. Their order here must stay
                    ' the same as in the CandleMeasurements signature and in the pattern calls
                    ' below.
                    CandleMeasurements(afOpen, afClose, afHigh, afLow, fCloseInTermsOfRange, _
                         fOpenInTermsOfRange, fBodyInTermsOfRange, fRangeOfCloseOfBar3InTermsOfBar2, fRangeOfCloseOfBar2InTermsOfBar3, _
                         fRangeOfCloseOfBar1InTermsOfBar2, fRangeOfCloseOfBar2InTermsOfBar1, fRangeOfBar1InTermsOfBar2, fRangeOfBar2InTermsOfBar3, _
                         fRangeOfBar2InTermsOfBar1, fRangeOfBar3InTermsOfBar2, nRecP1)
                    ' Bullish matching runs before bearish matching at each record. Records are
                    ' visited in ascending order, so results are appended in end-record order,
                    ' which the return contract depends on.
                    ThreeBarBullishPatterns(nRecP1, oDP, nSignalSign, fCloseInTermsOfRange, _
                        fRangeOfBar2InTermsOfBar3, fRangeOfCloseOfBar1InTermsOfBar2, fOpenInTermsOfRange, fRangeOfCloseOfBar2InTermsOfBar1, _
                        fBodyInTermsOfRange, fRangeOfBar1InTermsOfBar2, msName, NumMeasurements, enuCandleType.MorningStar, _
                        atPatternData, atPatternResults, nNumPatterns, False)
                    ThreeBarBearishPatterns(nRecP1, oDP, nSignalSign, fCloseInTermsOfRange, _
                        fRangeOfBar2InTermsOfBar3, fRangeOfCloseOfBar1InTermsOfBar2, fOpenInTermsOfRange, fRangeOfCloseOfBar2InTermsOfBar1, _
                        fBodyInTermsOfRange, fRangeOfBar1InTermsOfBar2, msName, NumMeasurements, enuCandleType.EveningStar, _
                        atPatternData, atPatternResults, nNumPatterns, False)
                End If

            Next nRecP1
            ' This returns the result list, while FindAllPatterns returns the pattern-data list
            ' built by the same calls.
            FindPatterns = atPatternResults

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Find instances of this pattern, through the entire CNSDP object.
    ''' </summary>
    ''' <param name="oDP">Data Provider to process.</param>
    ''' <param name="oIndicatorLib">Indicator library.</param>
    ''' <returns>List of patterns.</returns>
    Public Overloads Overrides Function FindAllPatterns( _
    ByVal oDP As CNSDPBase, _
    ByVal oIndicatorLib As CIndicatorLibBase _
    ) As TypePatternData()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nSignalSign As enuDirection()
            Dim anBarNum As Integer()
            Dim anPnFBarNum As Integer()
            Dim aoBoxes() As CPNFBox
            Dim aoColumns() As CPNFColumn
            Dim aoPnFCalculationParams(0 To 3) As Single
            Dim nPnFCalculationModel As Integer
            Dim nPnFBarSizeModel As Integer
            Dim apnfData As Single()()
            Dim nNumPatterns As Integer
            Dim atPatternData As TypePatternData() = Nothing
            Dim atPatternResults As TypePatternResult() = Nothing


            aoPnFCalculationParams(0) = 2
            aoPnFCalculationParams(1) = mafParamValue(0)
            aoPnFCalculationParams(2) = CInt(mafParamValue(1))
            aoPnFCalculationParams(3) = mnNumBarsToRun

            Dim oTBODP As COTDPBase
            oTBODP = oDP
            Dim oCalculations As CCalculationsBase
            oCalculations = oTBODP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, _
                enuTerm.enuTermShort, aoPnFCalculationParams)

            oCalculations.PointAndFigureData(aoColumns, nPnFBarSizeModel, aoBoxes, nPnFCalculationModel, apnfData)
            If nPnFBarSizeModel = 0 And nPnFCalculationModel = 0 Then
                Return Nothing
            End If
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Return Nothing
            End If

            ' The whole series is mapped, from record 0 to the last record.
            PnFToBar(nSignalSign, anPnFBarNum, anBarNum, aoColumns, aoBoxes, 0, oDP.NumRec - 1)
            Dim nRecP1 As Integer
            ' When NumRec is 5 or fewer, the loop body never runs and no patterns are found.
            For nRecP1 = 5 To (oDP.NumRec - 1)
                If oTBODP.ArrTBO(nRecP1) - oTBODP.ArrTBO(nRecP1 - 5) <= 5 Then
                    Dim afOpen As Single() = oDP.ArrOpen()
                    Dim afClose As Single() = oDP.ArrClose()
                    Dim afHigh As Single() = oDP.ArrHigh()
                    Dim afLow As Single() = oDP.ArrLow()
                    Dim fCloseInTermsOfRange As Single
                    Dim fOpenInTermsOfRange As Single
                    Dim fBodyInTermsOfRange As Single
                    Dim fRangeOfCloseOfBar3InTermsOfBar2 As Single
                    Dim fRangeOfCloseOfBar2InTermsOfBar3 As Single
                    Dim fRangeOfCloseOfBar1InTermsOfBar2 As Single
                    Dim fRangeOfCloseOfBar2InTermsOfBar1 As Single
                    Dim fRangeOfBar1InTermsOfBar2 As Single
                    Dim fRangeOfBar2InTermsOfBar3 As Single
                    Dim fRangeOfBar2InTermsOfBar1 As Single
                    Dim fRangeOfBar3InTermsOfBar2 As Single
                    CandleMeasurements(afOpen, afClose, afHigh, afLow, fCloseInTermsOfRange, _
                        fOpenInTermsOfRange, fBodyInTermsOfRange, fRangeOfCloseOfBar3InTermsOfBar2, fRangeOfCloseOfBar2InTermsOfBar3, _
                        fRangeOfCloseOfBar1InTermsOfBar2, fRangeOfCloseOfBar2InTermsOfBar1, fRangeOfBar1InTermsOfBar2, fRangeOfBar2InTermsOfBar3, _
                        fRangeOfBar2InTermsOfBar1, fRangeOfBar3InTermsOfBar2, nRecP1)
                    ThreeBarBullishPatterns(nRecP1, oDP, nSignalSign, fCloseInTermsOfRange, _
                        fRangeOfBar2InTermsOfBar3, fRangeOfCloseOfBar1InTermsOfBar2, fOpenInTermsOfRange, fRangeOfCloseOfBar2InTermsOfBar1, _
                        fBodyInTermsOfRange, fRangeOfBar1InTermsOfBar2, msName, NumMeasurements, enuCandleType.MorningStar, _
                        atPatternData, atPatternResults, nNumPatterns, False)
                    ThreeBarBearishPatterns(nRecP1, oDP, nSignalSign, fCloseInTermsOfRange, _
                        fRangeOfBar2InTermsOfBar3, fRangeOfCloseOfBar1InTermsOfBar2, fOpenInTermsOfRange, fRangeOfCloseOfBar2InTermsOfBar1, _
                        fBodyInTermsOfRange, fRangeOfBar1InTermsOfBar2, msName, NumMeasurements, enuCandleType.EveningStar, _
                        atPatternData, atPatternResults, nNumPatterns, False)
                End If

            Next nRecP1
            ' This returns the pattern-data list, not the result list that FindPatterns returns.
            FindAllPatterns = atPatternData

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    Public Overrides Sub PlotAllPatterns( _
    ByVal oDP As CNSDPBase, _
    ByVal oIndicatorLib As CIndicatorLibBase, _
    ByVal oPlot As CSystemPlotBase)
        Dim sNativeExceptionInfo As String = String.Empty

        Dim atData As TypePatternData()
        Dim fExtremeHigh As Single
        Dim fExtremeLow As Single
        Dim nExHighBar As Integer
        Dim nExLowBar As Integer

        Try
            ' An empty or missing data provider draws nothing, and no pattern search is made.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
            atData = FindAllPatterns(oDP, oIndicatorLib)

            ' When no patterns are found, nothing is drawn.
            If atData Is Nothing OrElse atData.Length = 0 Then Exit Sub
            For nInst As Integer = 0 To atData.Length - 1
                Dim i As Integer
                ' A bullish pattern uses index 1. Every other direction, bearish included, uses
                ' index 0.
                i = IIf(atData(nInst).nDirection = enuSignalSign.enuLong, 1, 0)

                ' The lowest low and highest high over the pattern's records set the rectangle's
                ' vertical extent.
                GetExtremes(oDP, atData(nInst).nStartRec, atData(nInst).nEndRec, _
                    fExtremeLow, fExtremeHigh, nExLowBar, nExHighBar)

                ' Colour, line style and width all depend on direction.
                oPlot.PlotPriceEngulfRect( _
                    atData(nInst).nStartRec, atData(nInst).nEndRec, fExtremeHigh, fExtremeLow, _
                            manLineColor(i), manLineStyle(i), manLineWidth(i))
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plot a specific pattern here. This is a pattern that was returned
    ''' by a call to FindPatterns. All parts of the Signal should be plotted.
    ''' </summary>
    ''' <param name="oDP">Data Provider to process.</param>
    ''' <param name="oIndicatorLib">Indicator library.</param>
    ''' <param name="oPlot">System plotting object.</param>
    ''' <param name="tResult">Result of function above.</param>
    ''' <param name="nStartRec">first record to plot.</param>
    ''' <param name="nEndRec">Last record to plot.</param>
    Public Overrides Sub PlotSpecificPattern( _
    ByVal oDP As CNSDPBase, _
    ByVal oIndicatorLib As CIndicatorLibBase, _
    ByVal oPlot As CSystemPlotBase, _
    ByVal tResult As TypePatternResult, _
    ByVal nStartRec As Integer, _
    ByVal nEndRec As Integer)
        Dim sNativeExceptionInfo As String = String.Empty

        Dim i As Integer
        Dim fExtremeHigh As Single
        Dim fExtremeLow As Single
        Dim nExHighBar As Integer
        Dim nExLowBar As Integer

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
            ' Index 1 is used for bullish results and index 0 for all others. Here it also selects
            ' the line style and width.
            i = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)

            ' The rectangle spans the requested nStartRec to nEndRec, not the bounds stored in
            ' tResult.
            GetExtremes(oDP, nStartRec, nEndRec, _
                    fExtremeLow, fExtremeHigh, nExLowBar, nExHighBar)

            oPlot.PlotPriceEngulfRect( _
                nStartRec, nEndRec, fExtremeHigh, fExtremeLow, _
                        manLineColor(i), manLineStyle(i), manLineWidth(i))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                ' This answer applies to every index, so no parameter can be edited.
                ParameterEditable = False  'parameters are NOT editable

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Return an array of SysMeas values, calculated for a specific point.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements( _
    ByVal nStartRec As Integer, _
    ByVal nEndRec As Integer, _
    ByVal oDP As CNSDPBase, _
    ByVal oSignals As CSignalsBase, _
    ByVal oIndicators As CIndicatorLibBase, _
    ByVal nIndex As Integer) As Single()

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' No system measurements are produced for any index or range.
            CalculateSystemMeasurements = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function
#End Region
End Class
