Imports ZenveLor

''' <summary>
''' Shifted moving average envelope. A moving average of the close is centred Shift bars back; its
''' slope over the last Interpolation Bars carries it forward to the current bar, and the bands lie
''' Offset ATRs above and below. Only bars up to the current one are read, so a value never changes
''' when later bars arrive. CSystemHURST builds its fast and slow cycle bands from it.
''' </summary>
Public Class CShiftedMA
	Inherits ZenveLor.CIndicatorBase
	
	Public Sub New()
		InitializeDescription("Shifted Moving Average Envelope", "HSMA", "Moving average carried forward by its slope over the shift, with bands a number of ATRs above and below.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
		InitializeParameters(6, New String() {"Periods", "Shift", "Offset (ATRs)", "Interpolation Bars", "Type (0 Simple, 1 Exponential, 2 Weighted)", "ATR Periods (-1 chart ATR)"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {20, 10, 1, 5, 0, -1})
		InitializeDisplaySettings(2, New String() {"Upper Band", "Lower Band"})
	End Sub
	
	Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
		Dim sError As String = String.Empty
		Try
			' The average needs Periods bars and the slope Interpolation Bars more.
			Return CInt(afMaxParam(0)) + CInt(afMaxParam(3))
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
	End Function
	
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		If ParameterValue(0) < 1 Then
			sErrorDescription = "Periods cannot be less than one."
			Return False
		End If
		If ParameterValue(3) < 0 Then
			sErrorDescription = "Interpolation Bars cannot be negative."
			Return False
		End If
		Return True
	End Function
	
	''' <summary>
	''' Fills afUpper and afLower for every record; bars before Periods - 1 + Interpolation Bars stay
	''' 0. Returns False when the average cannot be computed.
	''' </summary>
	Public Function CalculateBands(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afUpper() As Single, ByRef afLower() As Single) As Boolean
		Dim sError As String = String.Empty
		Try
			Dim afMA() As Single = Nothing
			Dim nPeriods As Integer = CInt(ParameterValue(0))
			Dim fShift As Single = ParameterValue(1)
			Dim fOffset As Single = ParameterValue(2)
			Dim nBars As Integer = CInt(ParameterValue(3))
			Dim nATRPeriods As Integer = CInt(ParameterValue(5))
			Dim fLine As Single
			Dim fATR As Single
			Dim bOk As Boolean
			Dim i As Integer
			
			ReDim afUpper(oDP.NumRec - 1)
			ReDim afLower(oDP.NumRec - 1)
			If nPeriods < 1 OrElse nBars < 0 OrElse nPeriods + nBars > oDP.NumRec Then Return False
			
			Select Case CInt(ParameterValue(4))
				Case 1 : bOk = oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriods, afMA)
				Case 2 : bOk = oIndicators.indWeightedMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriods, afMA)
				Case Else : bOk = oIndicators.indSimpleMovAvg(0, oDP.NumRec, oDP.ArrClose, nPeriods, afMA)
			End Select
			If Not bOk Then Return False
			
			' For example, averages 100 and then 102 two bars later, with a shift of 10 and 2
			' interpolation bars, give a line of 102 + 10 * 1 = 112 at the current bar.
			For i = nPeriods - 1 + nBars To oDP.NumRec - 1
				fLine = afMA(i)
				If nBars > 0 Then fLine += fShift * (afMA(i) - afMA(i - nBars)) / nBars
				If nATRPeriods > 0 Then fATR = oDP.ATREx(i, nATRPeriods) Else fATR = oDP.ATR(i)
				afUpper(i) = fLine + fOffset * fATR
				afLower(i) = fLine - fOffset * fATR
			Next i
			Return True
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
	End Function
	
	''' <summary>
	''' The upper band is the long output and the lower band the short one.
	''' </summary>
	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		bSeperateArrays = True
		Return CalculateBands(oDP, oIndicators, afLongIndicator, afShortIndicator)
	End Function
	
	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Dim sError As String = String.Empty
		Try
			Dim afUpper() As Single = Nothing
			Dim afLower() As Single = Nothing
			Dim nStart As Integer = CInt(ParameterValue(0)) - 1 + CInt(ParameterValue(3))
			
			If Not CalculateBands(oDP, oIndicators, afUpper, afLower) Then Exit Sub
			oPlot.PlotPriceIndicator(nStart, oDP.NumRec - 1, afUpper, manLineColor(0), manLineStyle(0), manLineWidth(0))
			oPlot.PlotPriceIndicator(nStart, oDP.NumRec - 1, afLower, manLineColor(1), manLineStyle(1), manLineWidth(1))
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
	End Sub
	
End Class
