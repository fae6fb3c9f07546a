' Builds standard error bands around a linear regression of one chosen price field. It either
' draws the top, middle and bottom bands on the price chart or returns the top and bottom bands as
' separate long and short entry filter series. Four parameters, indexed by the mnPARAM_ constants,
' select the price field (0 to 3, matching enuPriceField), the regression and smoothing periods,
' and a displacement. Plot and GetEntryFilterData both go through PlotIndicator, which re-checks
' its inputs, picks the price array, makes one library call and draws only when asked.
' GetStartIndex skips leading unusable values before each band is drawn.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CStandardErrorBands
       Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Standard Error Bands", "SEB", "Bands two standard errors around the linear regression curve of the chosen price field, smoothed and displaced.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
		InitializeParameters(4, New String() {"Price Field", "Regression Periods", "Smoothing Periods", "Displacement"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger}, _
		                     New Single() {3, 21, 3, 0})
		InitializeDisplaySettings(3, New String() {"Top Band", "Middle Band", "Bottom Band"})
	End Sub

	''' <summary>
	''' Indexes into mafParamValue, in the same order as the names given to InitializeParameters.
	''' </summary>
	Private Const mnPARAM_PRICEFIELD As Integer = 0			'price field
	Private Const mnPARAM_LR_PERIOD As Integer = 1			'regression period
	Private Const mnPARAM_SMOOTHING_PERIODS As Integer = 2	'smoothing periods
	Private Const mnPARAM_DISPLACEMENT As Integer = 3		'displacement periods

	''' <summary>
	''' The values line up with the numeric Price Field parameter, so PlotIndicator can compare that
	''' Single directly against these members.
	''' </summary>
	Public Enum enuPriceField
		Open = 0
		High = 1
		Low = 2
		Close = 3
	End Enum

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

		Dim sSource As String = String.Empty
		Try
			' The range check does not require a whole number, so 2.5 passes here. PlotIndicator
			' then matches no case and returns False.
			If mafParamValue(mnPARAM_PRICEFIELD) < 0 Or mafParamValue(mnPARAM_PRICEFIELD) > 3 Then
				sErrorDescription = "Price Field must be (0=Open, 1=High, 2=Low, 3=Close)"
				GoTo ValidParameters_Exit
			ElseIf mafParamValue(mnPARAM_LR_PERIOD) < 2 Then
				sErrorDescription = "Regression Periods must be greater than one (1)"
				GoTo ValidParameters_Exit
			ElseIf mafParamValue(mnPARAM_SMOOTHING_PERIODS) < 2 Then
				sErrorDescription = "Smoothing Periods must be greater than one (1)"
				GoTo ValidParameters_Exit
			ElseIf mafParamValue(mnPARAM_DISPLACEMENT) < 0 Then
				sErrorDescription = "Displacement must be positive"
				GoTo ValidParameters_Exit
			End If

			Return True

		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
ValidParameters_Exit:
	End Function

	Public Overrides Sub Plot( _
	ByVal oDP As CNSDPBase, _
	ByVal oIndicators As CIndicatorLibBase, _
	ByVal oPlot As CSystemPlotExBase, _
	ByVal oSignals As CVoteLineBase)

		Dim sSource As String = String.Empty
		Dim afTop() As Single = Nothing
		Dim afBot() As Single = Nothing
		Try
			' The band arrays are filled and then dropped. Only the drawing done inside
			' PlotIndicator has an effect here.
			PlotIndicator(oDP, afTop, afBot, oIndicators, oPlot, True)
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Sub

	Public Overrides Function GetEntryFilterData( _
	ByVal oDP As CNSDPBase, _
	ByVal oIndicators As CIndicatorLibBase, _
	ByRef afLongIndicator() As Single, _
	ByRef afShortIndicator() As Single, _
	ByRef bSeperateArrays As Boolean) As Boolean

		Dim sSource As String = String.Empty
		Try
			' The long output receives the top band and the short output the bottom band. Passing
			' Nothing for the plotter together with False keeps PlotIndicator from using it.
			bSeperateArrays = True
			Return PlotIndicator(oDP, afLongIndicator, afShortIndicator, oIndicators, Nothing, False)
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Function


	Private Function PlotIndicator( _
	ByVal oDP As CNSDPBase, _
	ByRef afTopIndicator() As Single, _
	ByRef afBottomIndicator() As Single, _
	ByVal oIndicators As CIndicatorLibBase, _
	ByVal oPlot As CSystemPlotBase, _
	ByVal bShouldPlot As Boolean) As Boolean

		Dim afMiddleIndicator() As Single = Nothing
		Dim afPriceData() As Single
		' These guards repeat the parameter checks and add record-count checks, so both callers
		' get False instead of a library call. With regression 21, smoothing 3 and 20 records,
		' Max(21, 3) = 21 > 20, and no bands are produced.
		If mafParamValue(mnPARAM_LR_PERIOD) < 2 Then Return False
		If mafParamValue(mnPARAM_SMOOTHING_PERIODS) < 2 Then Return False
		If oDP.NumRec < 1 Then Return False
		If Math.Max(mafParamValue(mnPARAM_LR_PERIOD), mafParamValue(mnPARAM_SMOOTHING_PERIODS)) > oDP.NumRec Then Return False

		' Select Case compares the Single parameter with each enum value. Any other value,
		' including a fraction, returns False.
		Select Case mafParamValue(mnPARAM_PRICEFIELD)
			Case enuPriceField.Open : afPriceData = oDP.ArrOpen()
			Case enuPriceField.High : afPriceData = oDP.ArrHigh()
			Case enuPriceField.Low : afPriceData = oDP.ArrLow()
			Case enuPriceField.Close : afPriceData = oDP.ArrClose()
			Case Else
				Return False
		End Select

		Dim bResult As Boolean
		Dim nStartIndex As Integer
		Dim nFirstIndex As Integer
		nStartIndex = oDP.NumRec - 1
		' The periods and the displacement are rounded by CInt. The output arrays go to the
		' library in bottom, middle, top order. The middle band exists only inside this method.
		bResult = oIndicators.indStandardErrorBands(0, oDP.NumRec, afPriceData, CInt(mafParamValue(mnPARAM_LR_PERIOD)), CInt(mafParamValue(mnPARAM_SMOOTHING_PERIODS)), CInt(mafParamValue(mnPARAM_DISPLACEMENT)), afBottomIndicator, afMiddleIndicator, afTopIndicator)

		If bResult = True And bShouldPlot = True Then

			' Each band starts at its own first usable index, but all of them end at the last
			' record, NumRec - 1. Display slots 0, 1 and 2 supply the style, matching the Top,
			' Middle and Bottom names.
			nFirstIndex = GetStartIndex(afTopIndicator)
			oPlot.PlotPriceIndicator(nFirstIndex, nStartIndex, afTopIndicator, _
				manLineColor(0), manLineStyle(0), manLineWidth(0))

			nFirstIndex = GetStartIndex(afMiddleIndicator)
			oPlot.PlotPriceIndicator(nFirstIndex, nStartIndex, afMiddleIndicator, _
				manLineColor(1), manLineStyle(1), manLineWidth(1))

			nFirstIndex = GetStartIndex(afBottomIndicator)
			oPlot.PlotPriceIndicator(nFirstIndex, nStartIndex, afBottomIndicator, _
				manLineColor(2), manLineStyle(2), manLineWidth(2))
		End If
		Return bResult
	End Function
	''' <summary>
	''' Returns the index of the first value strictly between 0 and 1E+20, so for {0, 0, 5.2} it
	''' returns 2. If no value qualifies, the loop ends with i equal to Length and is pulled back to
	''' the last index. An empty array yields -1.
	''' </summary>
	Private Shared Function GetStartIndex(ByVal afData() As Single) As Integer

		Dim i As Integer
		For i = 0 To afData.Length - 1
			If afData(i) > 0.0F And afData(i) < 1.0E+20 Then Exit For
		Next i
		If i > afData.Length - 1 Then i = afData.Length - 1
		Return i
	End Function
End Class
