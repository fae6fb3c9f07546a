' Finds rising and falling three-methods candle patterns, using a point-and-figure chart to supply
' the direction each bar is tested against. Each scan follows the same path. It builds a
' short-term point-and-figure calculation from the Box Size and Reversal parameters and maps its
' columns onto per-bar directions. Then, for every bar whose five-bar ArrTBO window rises by at
' most 5, it measures the candle and runs the shared five-bar bullish and bearish checks.
' FindPatterns scans a requested record range and returns results, while FindAllPatterns scans
' every record and returns pattern data. PlotAllPatterns runs that full scan itself and draws each
' pattern's price range. Handled exceptions are logged, and the member then falls through to its
' type's default return value.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CPatternCandleTM
	Inherits CPatternBase

    ''' <summary>
    ''' Registers the pattern's text, two display slots, two parameters, four measurement names and
    ''' strength defaults through base-class initialisers, so nothing here depends on a data path.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Three Methods", "TM", "Rising and falling three methods. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        ' Slot order matters: index 0 is Bearish and index 1 is Bullish. Both plot methods pick
        ' index 1 for long signals and 0 otherwise when reading the colour, style and width
        ' arrays.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Box Size is a float with default 1, and Reversal is an integer with default 3.
        ' ValidParameters requires both to be above zero, and both scans copy them into slots 1
        ' and 2 of the calculation parameters.
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

	''' <summary>
	''' Both values must be strictly positive. For example, Box Size 1 with Reversal 3 passes, while
	''' Reversal 0 or a negative Box Size fails and fills sErrorDescription. The non-short-circuit
	''' And evaluates both comparisons either way.
	''' </summary>
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Const sPROC As String = "CPatternCandleTM.ValidParameters"
		Dim sNativeInfo As String = String.Empty

		Try

			'NOTES: No Notes are needed

			'If not all parameters are set, the pattern instance is considered invalid
			If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
				Return True
			Else
				sErrorDescription = "Not all parameters are set!"
				Return False
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			' Only exceptions that FilterNativeException accepts reach this handler, and it also
			' fills sNativeInfo. After logging, the function ends without a Return and so yields
			' Boolean's default, False.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
		Get
			Const sPROC As String = "CPatternCandleTM.PatternDescription"
			Dim sNativeInfo As String = String.Empty

			Try

				' As the Default property, this is what an indexer call such as pattern("key")
				' reaches. The text comes entirely from the base-class GetDescription lookup.
				Return GetDescription(sKey)

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try

		End Get
	End Property

	Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
		Const sPROC As String = "CPatternCandleTM.PatternDescriptionFromCode"
		Dim sNativeInfo As String = String.Empty

		Try

			Return "Dummy Description"

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	Public Overrides Function GetAllPatternCodes() As String()
		Const sPROC As String = "CPatternCandleTM.PatternDescription"
		Dim sNativeInfo As String = String.Empty

		Try

			Return New String() {"All"} 'So far, there is just one possible code for all instances of these classes

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
		Const sPROC As String = "CPatternCandleTM.GetPatternCodeFromKey"
		Dim sNativeInfo As String = String.Empty

		Try

			' The key doubles as the pattern code and is passed back unchanged, with no mapping or
			' check against the codes listed by GetAllPatternCodes.
			Return sKey

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	''' <summary>
	''' Scans records nStartRec to nEndRec and returns the results gathered by the five-bar helpers.
	''' oIndicatorLib and atPrevResults are not read here.
	''' </summary>
	Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, _
	ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
		Const sPROC As String = "CPatternCandleTM.FindPatterns"
		Dim sNativeInfo As String = String.Empty

		Try

			'***************************************************************************************************************
			'***************************************************************************************************************
			'NOTES: Agression Algorithm to make sure all patterns are found...
			'Agression is a parameter that controls how many results we return from pattern search...
			'***************************************************************************************************************
			'***************************************************************************************************************
			Dim afParams() As Single = {2, mafParamValue(0), CType(mafParamValue(1), Integer), mnNumBarsToRun} 'afParams(1) - wave factor (for swing, wave trends, etc.) is always 2; afParams(2) - agression
			' The cast requires the data path to be a COTDPBase, whose GetDPCalculation and ArrTBO
			' the scan needs. Any other type throws InvalidCastException here.
			Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
			' The parameter array holds the constant 2 in slot 0, Box Size in slot 1, Reversal in
			' slot 2 and mnNumBarsToRun in slot 3. CType rounds Reversal to the nearest even
			' integer on ties, so 2.5 becomes 2 and 3.5 becomes 4.
			Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)
			Dim aptBoxes() As CPNFBox, aptColumn() As CPNFColumn
			Dim atPnF_ChartReversal_Value()() As Single
			Dim nNumColumns As Integer = 0, nNumBoxes As Integer = 0
			' Columns, boxes and their counts come back by reference. The early exit below fires
			' only when both counts are zero, so a chart with columns but no boxes, or the
			' reverse, still proceeds.
			oCalc.PointAndFigureData(aptColumn, nNumColumns, aptBoxes, nNumBoxes, atPnF_ChartReversal_Value)

			'First checking if the Calculations Object exists and is non-empty
			If nNumColumns = 0 And nNumBoxes = 0 Then
				'NOTES: There is NO valid swing data...
				Return Nothing
			End If

			'Second checking if the associated display path (if any) exists an is non-empty
			If (oDP Is Nothing) OrElse (oDP.NumRec = 0) Then
				'NOTES: No Notes are needed
				Return Nothing
			End If
            '***************************************************************************************************************
            '***************************************************************************************************************

			'*****************************************************************************************************************
			'*****************************************************************************************************************
			'*****************************************************************************************************************

			Dim anDirections() As enuDirection, anBarIndex() As Integer, anColumnIndexBar() As Integer
			' Directions are mapped from record 0 rather than nStartRec, so anDirections is filled
			' for every bar up to nEndRec, including the bars before nStartRec.
			PnFToBar(anDirections, anBarIndex, anColumnIndexBar, aptColumn, aptBoxes, 0, nEndRec)

			' These accumulators are declared before the loop so they outlive each iteration. The
			' loop below starts no earlier than record 5 so that nRecIndex - 5 stays a valid
			' index, for example nStartRec 2 starts at 5 and reads ArrTBO(0). If nEndRec is below
			' that start, the loop never runs and Nothing is returned.
			Dim atPatternData() As TypePatternData, atResults() As TypePatternResult, nNumPatterns As Integer

			'NOTE: If you want really look BACK - just change the second parameter of Max fucntion call (5) to the number of bars you need!
			For nRecIndex As Integer = Math.Max(nStartRec, 5) To nEndRec

				' Compares ArrTBO at the current bar with ArrTBO five bars back. Values 100 and
				' 105 pass, while 100 and 106 skip the bar entirely, with no measurements and no
				' checks.
				If oOTDP.ArrTBO(nRecIndex) - oOTDP.ArrTBO(nRecIndex - 5) <= 5 Then 'The five bar candle patterns only make sense within the same day!

					' The price arrays are fetched again for each qualifying bar.
					' CandleMeasurements takes the whole arrays plus nRecIndex and fills the
					' spread and average outputs declared below.
					Dim nOpen() As Single = oDP.ArrOpen
					Dim nClose() As Single = oDP.ArrClose
					Dim nHigh() As Single = oDP.ArrHigh
					Dim nLow() As Single = oDP.ArrLow
					Dim nTotal As Single, nBodySpread As Single, nDownShadowSpread As Single
					Dim nUpShadowSpread As Single, nBodyBelow As Single, nBodyAbove As Single, nBodyAvg As Single, nDownShadowAvg As Single
					Dim nTotalAvg As Single, nMiddleAvg As Single, nBodyMiddle As Single
					' Only the total average, body spread, both shadow spreads and total are
					' forwarded to the checks. The bullish check, which alone is given
					' enuCandleType.ThreeMethodsBull, runs before the bearish one at each bar.
					CandleMeasurements(nOpen, nClose, nHigh, nLow, nTotalAvg, nBodySpread, nUpShadowSpread, nDownShadowSpread, nTotal, nMiddleAvg, nBodyMiddle, _
					nBodyBelow, nBodyAbove, nBodyAvg, nDownShadowAvg, nRecIndex)

					'Check for the 5 candle bullish patterns
					FiveBarBullishPatterns(nRecIndex, oDP, anDirections, nTotalAvg, nBodySpread, nUpShadowSpread, _
					nDownShadowSpread, nTotal, msName, NumMeasurements, enuCandleType.ThreeMethodsBull, atPatternData, atResults, nNumPatterns, False)

					'Check for the 5 candle bearish patterns
					FiveBarBearishPatterns(nRecIndex, oDP, anDirections, nTotalAvg, nBodySpread, nUpShadowSpread, _
					nDownShadowSpread, nTotal, msName, NumMeasurements, atPatternData, atResults, nNumPatterns, False)

				End If

			Next

			' Returns whatever the helpers left in atResults, or Nothing when none was stored.
			Return atResults

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	''' <summary>
	''' Runs the same pipeline as FindPatterns but ignores any requested range. Directions are
	''' mapped through NumRec - 1, every record from 5 onward is scanned, and pattern data is
	''' returned instead of results.
	''' </summary>
	Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
		Const sPROC As String = "CPatternCandleTM.FindAllPatterns"
		Dim sNativeInfo As String = String.Empty

		Try


			'***************************************************************************************************************
			'***************************************************************************************************************
			'NOTES: Agression Algorithm to make sure all patterns are found...
			'Agression is a parameter that controls how many results we return from pattern search...
			'***************************************************************************************************************
			'***************************************************************************************************************
			Dim afParams() As Single = {2, mafParamValue(0), CType(mafParamValue(1), Integer), mnNumBarsToRun} 'afParams(1) - wave factor (for swing, wave trends, etc.) is always 2; afParams(2) - agression
			Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
			Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)
			Dim aptBoxes() As CPNFBox, aptColumn() As CPNFColumn
			Dim atPnF_ChartReversal_Value()() As Single
			Dim nNumColumns As Integer = 0, nNumBoxes As Integer = 0
			oCalc.PointAndFigureData(aptColumn, nNumColumns, aptBoxes, nNumBoxes, atPnF_ChartReversal_Value)

			'First checking if the Calculations Object exists and is non-empty
			If nNumColumns = 0 And nNumBoxes = 0 Then
				'NOTES: There is NO valid swing data...
				Return Nothing
			End If

			'Second checking if the associated display path (if any) exists an is non-empty
			If (oDP Is Nothing) OrElse (oDP.NumRec = 0) Then
				'NOTES: No Notes are needed
				Return Nothing
			End If
			'***************************************************************************************************************
			'***************************************************************************************************************

			'*****************************************************************************************************************
			'*****************************************************************************************************************
			'*****************************************************************************************************************

			Dim anDirections() As enuDirection, anBarIndex() As Integer, anColumnIndexBar() As Integer
			' The whole data path is mapped because the loop below reaches the last record.
			PnFToBar(anDirections, anBarIndex, anColumnIndexBar, aptColumn, aptBoxes, 0, oDP.NumRec - 1)

			Dim atPatternData() As TypePatternData, atResults() As TypePatternResult, nNumPatterns As Integer

			' Starting at 5 keeps ArrTBO(nRecIndex - 5) in range. A data path with six or fewer
			' records never enters the loop and yields Nothing.
			For nRecIndex As Integer = 5 To oDP.NumRec - 1

				If oOTDP.ArrTBO(nRecIndex) - oOTDP.ArrTBO(nRecIndex - 5) <= 5 Then 'The five bar candle patterns only make sense within the same day!

					Dim nOpen() As Single = oDP.ArrOpen()
					Dim nClose() As Single = oDP.ArrClose()
					Dim nHigh() As Single = oDP.ArrHigh()
					Dim nLow() As Single = oDP.ArrLow()
					Dim nTotal As Single, nBodySpread As Single, nDownShadowSpread As Single
					Dim nUpShadowSpread As Single, nBodyBelow As Single, nBodyAbove As Single, nBodyAvg As Single, nDownShadowAvg As Single
					Dim nTotalAvg As Single, nMiddleAvg As Single, nBodyMiddle As Single
					CandleMeasurements(nOpen, nClose, nHigh, nLow, nTotalAvg, nBodySpread, nUpShadowSpread, nDownShadowSpread, nTotal, nMiddleAvg, nBodyMiddle, _
					nBodyBelow, nBodyAbove, nBodyAvg, nDownShadowAvg, nRecIndex)

					'Check for the 5 candle bullish patterns
					FiveBarBullishPatterns(nRecIndex, oDP, anDirections, nTotalAvg, nBodySpread, nUpShadowSpread, _
					nDownShadowSpread, nTotal, msName, NumMeasurements, enuCandleType.ThreeMethodsBull, atPatternData, atResults, nNumPatterns, False)

					'Check for the 5 candle bearish patterns
					FiveBarBearishPatterns(nRecIndex, oDP, anDirections, nTotalAvg, nBodySpread, nUpShadowSpread, _
					nDownShadowSpread, nTotal, msName, NumMeasurements, atPatternData, atResults, nNumPatterns, False)

				End If

			Next

			' PlotAllPatterns relies on this array, treating both Nothing and empty as nothing to
			' draw.
			Return atPatternData

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	''' <summary>
	''' Draws every pattern found across the whole data path. It recomputes the full scan on each
	''' call rather than using earlier results.
	''' </summary>
	Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
		Const sPROC As String = "CPatternCandleTM.PlotAllPatterns"
		Dim sNativeInfo As String = String.Empty

		Try

			If (oDP Is Nothing) OrElse (oDP.NumRec = 0) Then Exit Sub
			' Both a missing data path and an empty pattern list end the plot quietly.
			Dim atPatternData() As TypePatternData = FindAllPatterns(oDP, oIndicatorLib)
			If (atPatternData Is Nothing) OrElse (atPatternData.Length = 0) Then Exit Sub

			For nPatternIndex As Integer = 0 To atPatternData.Length - 1

				Dim tPattern As TypePatternData = atPatternData(nPatternIndex)
				' Any direction other than enuLong, including a neutral value, is drawn with the
				' Bearish slot.
				Dim nDirectionIndex As Integer = IIf(tPattern.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)

				Dim nLow As Single, nHigh As Single, nLowestRec As Integer, nHighestRec As Integer
				' Finds the highest high and lowest low between the pattern's start and end
				' records, and the rectangle spans that price band. The extreme record indices are
				' not used for drawing.
				GetExtremes(oDP, tPattern.nStartRec, tPattern.nEndRec, nHigh, nLow, nLowestRec, nHighestRec)

				' Colour, style and width all follow direction, as in PlotSpecificPattern.
				oPlot.PlotPriceEngulfRect(tPattern.nStartRec, tPattern.nEndRec, nLow, nHigh, _
				manLineColor(nDirectionIndex), manLineStyle(nDirectionIndex), manLineWidth(nDirectionIndex))

			Next nPatternIndex


		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub
	''' <summary>
	''' Draws one result as a rectangle. The record span comes from the nStartRec and nEndRec
	''' arguments, not from tResult, which supplies only the direction.
	''' </summary>
	Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, _
	ByVal oPlot As CSystemPlotBase, ByVal tResult As CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
		Const sPROC As String = "CPatternCandleTM.PlotSpecificPattern"
		Dim sNativeInfo As String = String.Empty

		Try

			If (oDP Is Nothing) OrElse (oDP.NumRec = 0) Then Exit Sub

			' The mapping matches the constructor's slot order, with long using slot 1 (Bullish)
			' and every other direction using slot 0 (Bearish).
			Dim nDirectionIndex As Integer = IIf(tResult.nDirection = CPatternBase.enuSignalSign.enuLong, 1, 0)

			Dim nLow As Single, nHigh As Single, nLowestRec As Integer, nHighestRec As Integer
			' The price band is taken over exactly the caller's range, so a wider range than the
			' pattern gives a taller rectangle.
			GetExtremes(oDP, nStartRec, nEndRec, nHigh, nLow, nLowestRec, nHighestRec)

			oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, nLow, nHigh, _
			manLineColor(nDirectionIndex), manLineStyle(nDirectionIndex), manLineWidth(nDirectionIndex))

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub

	'Pattern doesn't have any visible and adjustable parameters, so no dialog box will be shown to the user
	Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
		Get
			Const sPROC As String = "CPatternCandleTM.ParameterEditable"
			Dim sNativeInfo As String = String.Empty

			Try

				' nIndex is ignored, so every index, Box Size and Reversal included, reports as
				' not editable.
				Return False

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try

		End Get
	End Property

	Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
		Const sPROC As String = "CPatternCandleTM.CalculateSystemMeasurements"
		Dim sNativeInfo As String = String.Empty

		Try

			Return Nothing

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

End Class
