' Computes the stochastic oscillator from high, low and close. It either draws %K and %D on one
' shared custom scale marked at 0, 20, 80 and 100, or returns %K as entry filter data. Three
' periods are read from mafParamValue(0) to (2): the K periods, the KS slowing periods and the D
' periods, defaulting to 14, 3 and 3. ValidParameters requires each to be at least 2 and KSPeriods
' to be strictly smaller than KPeriods.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CStochastics
       Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Stochastics", "STO", "%K, where the close lies in the range of the K periods, slowed, and its average %D.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
		InitializeParameters(3, New String() {"KPeriods", "KSPeriods", "DPeriods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
		                     New Single() {14, 3, 3})
		InitializeDisplaySettings(2, New String() {"%K", "%D"})
	End Sub

	Public Overrides Sub Plot( _
	ByVal oDP As CNSDPBase, _
	ByVal oIndicators As CIndicatorLibBase, _
	ByVal oPlot As CSystemPlotExBase, _
	ByVal oSignals As CVoteLineBase)

		Dim sSource As String = String.Empty
		Dim afResult() As Single
		Dim afK() As Single
		Try
			Dim afMax() As Single
			Dim afMin() As Single
			Dim afChannel(3) As Single
			Dim asChannel(3) As String
			With oDP
				' The library fills afK with the series drawn in display slot 0 (%K) and afResult
				' with the one drawn in slot 1 (%D). Nothing is drawn unless the call reports
				' success.
				If oIndicators.indStochastic(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), CInt(mafParamValue(2)), afK, afResult) = True Then
					' The minimum and maximum are taken across both series, and the same pair goes
					' to both lines and to the scale, so %K and %D share one vertical range.
					afMin = oIndicators.indMinArray(0, .NumRec, afK, afResult)
					afMax = oIndicators.indMaxArray(0, .NumRec, afK, afResult)
					oPlot.PlotFullIndicator(0, .NumRec - 1, afK, manLineColor(0), manLineStyle(0), manLineWidth(0), afMin, afMax)
					oPlot.PlotFullIndicator(0, .NumRec - 1, afResult, manLineColor(1), manLineStyle(1), manLineWidth(1), afMin, afMax)
					' These are four reference levels and their labels, stored in ascending order
					' to match the count of 4 passed to PlotFullScaleCustom.
					afChannel(3) = 100.0F
					afChannel(2) = 80.0F
					afChannel(1) = 20.0F
					afChannel(0) = 0.0F
					asChannel(3) = "100"
					asChannel(2) = "80"
					asChannel(1) = "20"
					asChannel(0) = "0"
					oPlot.PlotFullScaleCustom(4, afChannel, asChannel, afMin, afMax, False, oPlot.Palette(enuPCDPalette.enuPalScale))
				End If
			End With
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

		Dim sSource As String = String.Empty
		Try
			If mafParamValue(0) < 2.0F Then sErrorDescription = "KPeriods cannot be less than two (2)." : GoTo ValidParameters_Exit
			If mafParamValue(1) < 2.0F Then sErrorDescription = "KSPeriods cannot be less than two (2)." : GoTo ValidParameters_Exit
			If mafParamValue(2) < 2.0F Then sErrorDescription = "DPeriods cannot be less than two (2)." : GoTo ValidParameters_Exit

			' Together with the next check, this makes KSPeriods strictly less than KPeriods. The
			' pair 14 and 3 passes, 3 and 3 fails here, and 3 and 5 fails on the next line. Any
			' failure or caught exception returns the default False.
			If mafParamValue(0) - mafParamValue(1) = 0 Then sErrorDescription = "KPeriods and KSPeriods cannot equal each other." : GoTo ValidParameters_Exit
			If mafParamValue(1) > mafParamValue(0) Then sErrorDescription = "KSPeriods cannot be greater then KPeriods." : GoTo ValidParameters_Exit

			Return True

		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
ValidParameters_Exit:
	End Function

	Public Overrides Function GetEntryFilterData( _
	ByVal oDP As CNSDPBase, _
	ByVal oIndicators As CIndicatorLibBase, _
	ByRef afLongIndicator() As Single, _
	ByRef afShortIndicator() As Single, _
	ByRef bSeperateArrays As Boolean) As Boolean

		Dim sSource As String = String.Empty
		Dim afK() As Single

		Try
			With oDP
				' afLongIndicator takes the first output, the series Plot draws as %K. The local
				' afK takes the second output, the %D series, which is then dropped.
				GetEntryFilterData = oIndicators.indStochastic(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), CInt(mafParamValue(2)), afLongIndicator, afK)
			End With
			' Long and short share one array on success, and bSeperateArrays False tells the
			' caller so.
			If GetEntryFilterData = True Then afShortIndicator = afLongIndicator
			bSeperateArrays = False
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Function
End Class
