' Builds the two cloud spans from the other line classes and shifts them forward in time.
' GetEntryFilterData creates a conversion line and a base line, gives them period counts taken
' from this object's parameters and averages their outputs into span A. It then reruns the base
' line with the span B period count to get span B. Both spans are written into arrays that are
' longer than the data by the lead shift. Plot calls GetEntryFilterData and draws each span over
' the shifted bar range, one display slot per span.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CIchiCloud
	Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Ichi Cloud", "IC_CLOUD", "Leading span A (the mean of the conversion and base lines) and span B (a base line over its own periods), moved forward by the lead shift.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
		' Parameter indexes are 0 conversion periods, 1 base periods, 2 span B periods and 3 lead
		' shift. The other methods read them by these indexes, so the order must stay fixed.
		InitializeParameters(4, New String() {"Conversion Periods", "Base Periods", "Span B Periods", "Lead Shift"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger}, New Single() {9, 26, 52, 26})
		InitializeDisplaySettings(2, New String() {"Span A", "Span B"})
	End Sub
	
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			
			' Checks stop at the first bad value, so only one message is reported even when
			' several values are invalid. Conversion periods may be 1, the two other period counts
			' need at least 2, and a lead shift of 0 is allowed, which leaves the spans unshifted.
			If ParameterValue(0) < 1 Then
				sErrorDescription = "Invalid Conversion Periods."
				ValidParameters = False
				Exit Function
			End If
			If ParameterValue(1) < 2 Then
				sErrorDescription = "Invalid Base Periods."
				ValidParameters = False
				Exit Function
			End If
			If ParameterValue(2) < 2 Then
				sErrorDescription = "Invalid Span B Periods."
				ValidParameters = False
				Exit Function
			End If
			If ParameterValue(3) < 0 Then
				sErrorDescription = "Invalid Lead Shift."
				ValidParameters = False
				Exit Function
			End If
			
			ValidParameters = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' When the filter accepts the exception, it is logged and the function returns its
			' default False.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Dim sNativeStack As String = String.Empty
		Dim afLongIndic() As Single
		Dim afShortIndic() As Single
		Dim bSeperateArrays As Boolean
		
		Try
			Dim nShift As Integer
			
			' Plot reads the shift itself to place the arrays, and it must match the value
			' GetEntryFilterData uses to size them.
			nShift = CInt(ParameterValue(3))
			
			ReDim afLongIndic(oDP.NumRec - 1)
			ReDim afShortIndic(oDP.NumRec - 1)
			
			If Not GetEntryFilterData(oDP, oIndicators, afLongIndic, afShortIndic, bSeperateArrays) Then Exit Sub
			
			' Slots nShift to NumRec-1+nShift are exactly the filled part of the lengthened
			' arrays. With 100 bars and a shift of 26, that is 26 to 125, reaching 26 bars past
			' the last data bar.
			oPlot.PlotPriceIndicator(nShift, oDP.NumRec - 1 + nShift, afLongIndic, manLineColor(0), manLineStyle(0), manLineWidth(0))
			' Span B is drawn over the same range with display slot 1.
			oPlot.PlotPriceIndicator(nShift, oDP.NumRec - 1 + nShift, afShortIndic, manLineColor(1), manLineStyle(1), manLineWidth(1))
			
			Exit Sub
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Sub
	
	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			Dim afBase() As Single
			Dim afConversion() As Single
			Dim i As Integer
			Dim nShift As Integer
			Dim oCLine As New CConversionLine
			Dim oBLine As New CBaseLine
			
			nShift = CInt(ParameterValue(3))
			
			' The nested lines get whole-number periods. The span B period count is loaded into
			' the base line later, after span A is finished.
			oCLine.ParameterValue(0) = CInt(ParameterValue(0))
			oBLine.ParameterValue(0) = CInt(ParameterValue(1))
			
			ReDim afConversion(oDP.NumRec - 1)
			ReDim afBase(oDP.NumRec - 1)
			' The outputs are lengthened by the shift so that the last bar's value lands nShift
			' slots beyond it. Slots 0 to nShift-1 stay at 0, because the loops below start at
			' nShift.
			ReDim afLongIndicator(oDP.NumRec - 1 + nShift)
			ReDim afShortIndicator(oDP.NumRec - 1 + nShift)
			
			' The same array is passed for both outputs, so after the call it holds whichever one
			' the nested line assigned last, and both carry the same midpoint values. A False here
			' returns this function's default False.
			If Not oCLine.GetEntryFilterData(oDP, oIndicators, afConversion, afConversion, bSeperateArrays) Then Exit Function
			If Not oBLine.GetEntryFilterData(oDP, oIndicators, afBase, afBase, bSeperateArrays) Then Exit Function
			
			For i = nShift To oDP.NumRec - 1 + nShift
				' Span A at slot i comes from data bar i-nShift. With a shift of 26, slot 26 takes
				' bar 0, where a conversion value of 104 and a base value of 100 give 102.
				afLongIndicator(i) = (afConversion(i - nShift) + afBase(i - nShift)) / 2
			Next i
			
			' The base-line object is reused with the span B period count and overwrites afBase,
			' so this step must come after the span A loop has read the base values.
			oBLine.ParameterValue(0) = CInt(ParameterValue(2))
			If Not oBLine.GetEntryFilterData(oDP, oIndicators, afBase, afBase, bSeperateArrays) Then Exit Function
			For i = nShift To oDP.NumRec - 1 + nShift
				' Span B receives the same forward shift as span A, slot i taking data bar
				' i-nShift.
				afShortIndicator(i) = afBase(i - nShift)
			Next i
			
			' True tells callers that the long and short outputs are two different series.
			bSeperateArrays = True
			
			GetEntryFilterData = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' A caught exception is logged and leaves the result at False, so Plot draws nothing.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
End Class
