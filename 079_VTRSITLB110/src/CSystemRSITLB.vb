' Implements an RSI trendline-break trading system on closing prices. It keeps one RSI indicator
' object and one trendline pattern object, and copies the system's parameters back into both
' before every run. Both entry points follow the same path: compute the RSI, pass it with both
' objects to RunSignals, narrow the result with FilterSignals using Short Above, Long Below and
' the centre level, then record it with RecordSignals. CreatePlot also draws the indicator and the
' signals.
Imports ZenveLor
Imports VTIndi110
Imports System.Math
Imports System.Runtime.InteropServices

Public Class CSystemRSITLB
	Inherits CSystemBase

	'RSI
	Private mnSystemParms As Integer = 0
	''' <summary>
	''' Both counters are replaced in the constructor by the indicator's plus the trendlines'
	''' counts. mnSystemParms then marks where the system-level parameters begin in this object's
	''' parameter list.
	''' </summary>
	Private mnSystemLines As Integer = 10
	''' <summary>
	''' These two counts size the extra parameters and lines that PrepTALNERIAParms prepares beyond
	''' those of the indicator and the trendlines.
	''' </summary>
	Private mnNumSystemParms As Integer = 5
	Private mnNumSystemLines As Integer = 9
	
	'Enforced constants
	Private Const mfLOWEST_VALUE As Single = 0
	''' <summary>
	''' The centre level is passed both to PrepTALNERIAParms and to FilterSignals, so both use the
	''' same midpoint.
	''' </summary>
	Private Const mfCENTER_VALUE As Single = 50
	Private Const mfHIGHEST_VALUE As Single = 100
	Private Const mfINCREMENT_VALUE As Single = 10
	''' <summary>
	''' Passed with the range constants to PrepTALNERIAParms when the parameter set is built.
	''' </summary>
	Private Const mfSHORT_ABOVE As Single = 50
	Private Const mfLONG_BELOW As Single = 50

	Private moInd As CRelStrengthIndex
	Private moTrendlines As CPatternTrendlines

	''' <summary>
	''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
	''' Below; the lines the indicator's, the trendlines' and the pivots'.
	''' </summary>
	Public Sub New()
		Dim tSysParms As structParms, tSysLines As structLines
		Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

		moInd = New CRelStrengthIndex
		moTrendlines = New CPatternTrendlines
		' The indicator and trendline objects must exist before this step, because the counts on
		' the following lines are read from them.
		PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
		mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
		mnSystemLines = moInd.NumLines + moTrendlines.NumLines

		InitializeDescription("RSI Trendline Break", "RSITLB", "Trendline breaks of the RSI: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
		InitializeSystem(enuSystemClass.enuSystemClassPattern)
		InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
		InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
		' Each line array holds the indicator's and trendlines' lines plus mnNumSystemLines more,
		' so mnSystemLines must already hold its computed value.
		Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
		LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
		InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
	End Sub

	''' <summary>
	''' Runs the signal pipeline only over the requested record range, without plotting, and with
	''' filtered-only output turned off.
	''' </summary>
	Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
			ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
			ByVal oIndicators As CIndicatorLibBase)
		Dim sPatResults As String = String.Empty
		Dim arrFlat As Single()
		Try
		'Use variables defined at system level to run system
		Dim nRSIPeriod As Integer
		Dim fShortLevel As Single
		Dim fLongLevel As Single
		Dim bFilteredOnly As Boolean = False
		Dim bReverseOnLR As Boolean = True
		Dim tCurResult As CPatternBase.TypePatternResult()

		'write system parameters to other objects
		WriteParametersBack(Me, moInd, moTrendlines)


		'get parameters
		nRSIPeriod = moInd.ParameterValue(0)
		' The system's own values follow the indicator and trendline parameters: Short Above at
		' offset 0 and Long Below at offset 1.
		fShortLevel = ParameterValue(mnSystemParms + 0)
		fLongLevel = ParameterValue(mnSystemParms + 1)

		 ' The RSI is always computed from record 0 over all records, not from nStartRec. If the
		 ' call does not report True, no signals are produced.
		 If oIndicators.indRelStrengthIndex(0, oDP.NumRec, oDP.ArrClose, nRSIPeriod, arrFlat) = True Then

			'Set the current result to signal on the current array
			tCurResult = RunSignals(nStartRec, nEndRec, oDP, _
					oSignals, oIndicators, Nothing, bFilteredOnly, moTrendlines, moInd, arrFlat)

			'filter preliminary signal results
			tCurResult = FilterSignals(nStartRec, nEndRec, fShortLevel, _
					fLongLevel, mfCENTER_VALUE, bReverseOnLR, _
					oDP, arrFlat, tCurResult)

			'add signals
			RecordSignals(tCurResult, oDP, oSignals, arrFlat)

		End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPatResults)
			' Only exceptions accepted by FilterNativeException reach this handler, with
			' sPatResults filled by that filter. Any other exception propagates to the caller.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPatResults, False)
		End Try
	End Sub 'CreateSignals

	''' <summary>
	''' Runs the same pipeline as CreateSignals, but over the whole series and with the plot object
	''' and True passed to RunSignals. It then draws the results.
	''' </summary>
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
			ByVal oIndicators As CIndicatorLibBase, _
			ByVal oPlot As CSystemPlotBase)
		Dim sPatResults As String = String.Empty
		Dim arrFlat As Single()
		Try
		Dim fNSig As Single()
		Dim fNSigValue As Single()
		Dim bFilteredOnly As Boolean = False
		Dim bShowSystemLines As Boolean = False
		Dim bReverseOnLR As Boolean = True
		'Use variables defined at system level to run system
		Dim nRSIPeriod As Integer
		Dim fShortLevel As Single
		Dim fLongLevel As Single
		Dim tCurResult As CPatternBase.TypePatternResult()

		WriteParametersBack(Me, moInd, moTrendlines)

		WriteLinesBack(Me, moInd, moTrendlines)

		'Get parameters
		nRSIPeriod = moInd.ParameterValue(0)
		fShortLevel = ParameterValue(mnSystemParms + 0)
		fLongLevel = ParameterValue(mnSystemParms + 1)

		' The RSI period must lie between 1 and the number of records. Otherwise nothing is
		' computed or drawn.
		If moInd.ParameterValue(0) <= 0 Or _
			 moInd.ParameterValue(0) > oDP.NumRec Then
				Exit Sub
		End If

		If oDP.NumRec <= 0 Then
			Exit Sub
		End If

		 If oIndicators.indRelStrengthIndex(0, oDP.NumRec, oDP.ArrClose, nRSIPeriod, arrFlat) = True Then
			'Set the current result to signal on the current array
			tCurResult = RunSignals(0, oDP.NumRec - 1, oDP, _
					oSignals, oIndicators, oPlot, True, moTrendlines, moInd, arrFlat)

			'Filter the current signal results
			tCurResult = FilterSignals(0, oDP.NumRec - 1, _
					fShortLevel, fLongLevel, mfCENTER_VALUE, _
					bReverseOnLR, oDP, arrFlat, _
					tCurResult)

			'Add the signals to the system object
			RecordSignals(tCurResult, oDP, oSignals, arrFlat)

			' fNSig stays all zeros. fNSigValue starts at 100 for every record and is then
			' combined with the RSI through indMaxArray. Both arrays go to the signal and pivot
			' plotting calls.
			fNSig = New Single(oDP.NumRec - 1) {}
			fNSigValue = New Single(oDP.NumRec - 1) {}
			Dim i As Integer
			For i = 0 To oDP.NumRec - 1
				fNSigValue(i) = mfHIGHEST_VALUE
			Next i
			fNSigValue = oIndicators.indMaxArray(0, oDP.NumRec, fNSigValue, arrFlat)

			'Plot the indicator
			moInd.Plot(oDP, oIndicators, oPlot, Nothing)

			'Plot the signals
			PlotSignals(tCurResult, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, arrFlat, fNSig, fNSigValue, bFilteredOnly)

			'Plot the pivots
			If bShowSystemLines Then PlotPivots(arrFlat, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, fNSig, fNSigValue, oIndicators)

		End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPatResults)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPatResults, False)
		End Try
	End Sub 'Plot
End Class 'CSystemRSITLB
