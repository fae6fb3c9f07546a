' Computes the midpoint of the rolling highest high and lowest low over a set number of periods,
' by default a short one of 9, and draws it as a single price line. Plot gets its series from
' GetEntryFilterData. That method fetches both rolling extremes from the indicator library,
' averages them per bar and puts identical copies into the long and short outputs. CIchiCloud
' creates this class and sets its period count to build span A, and exceptions accepted by the
' native filter are logged and swallowed.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CConversionLine
	Inherits CIndicatorBase

	''' <summary>
	''' One period-type parameter named Periods, default 9, and one display line. Plot reads the
	''' line's colour, style and width from slot 0.
	''' </summary>
	Public Sub New()
		InitializeDescription("Ichi Conversion Line", "IC_CONV", "Midpoint of the highest high and the lowest low over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
		InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {9})
		InitializeDisplaySettings(1, New String() {"Conversion Line"})
	End Sub
	
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			
			' Any period count below 2 is rejected with a message. Because the comparison uses the
			' Single as stored, a fractional value like 1.5 fails too.
			If ParameterValue(0) < 2 Then
				sErrorDescription = "Invalid Periods."
				ValidParameters = False
				Exit Function
			End If
			
			ValidParameters = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' Runs only if the filter accepts the exception. The function then returns the Boolean
			' default, False, which reads as invalid parameters.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Dim sNativeStack As String = String.Empty
		Dim AFLongIndicator() As Single
		Dim AFShortIndicator() As Single
		Dim bSeperateArrays As Boolean
		
		Try
			
			' These sizes are replaced, because GetEntryFilterData re-dimensions both arrays
			' through its ByRef parameters.
			ReDim AFLongIndicator(oDP.NumRec - 1)
			ReDim AFShortIndicator(oDP.NumRec - 1)
			
			' If the data could not be built, the sub returns without drawing anything.
			If Not GetEntryFilterData(oDP, oIndicators, AFLongIndicator, AFShortIndicator, bSeperateArrays) Then Exit Sub
			
			' Only the long array is drawn, from bar 0 to the last bar, because the short one
			' holds the same values.
			oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, AFLongIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
			
			Exit Sub
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Sub
	
	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			Dim afHighestHigh() As Single
			Dim afLowestLow() As Single
			Dim i As Integer
			Dim nPeriods As Integer
			
			' The Single parameter is rounded to a whole number, with halves going to the even
			' neighbour, so 9.5 becomes 10.
			nPeriods = CInt(ParameterValue(0))
			
			ReDim afHighestHigh(oDP.NumRec - 1)
			ReDim afLowestLow(oDP.NumRec - 1)
			ReDim afLongIndicator(oDP.NumRec - 1)
			ReDim afShortIndicator(oDP.NumRec - 1)
			
			' A False from either library call ends the function with False before any midpoint is
			' written.
			If Not oIndicators.indHighestHigh(0, oDP.NumRec, oDP.ArrHigh, nPeriods, afHighestHigh) Then GetEntryFilterData = False : Exit Function
			If Not oIndicators.indLowestLow(0, oDP.NumRec, oDP.ArrLow, nPeriods, afLowestLow) Then GetEntryFilterData = False : Exit Function
			
			For i = 0 To oDP.NumRec - 1
				' Midpoint per bar: with a 9-bar high of 52 and low of 48, the line value is 50.
				afLongIndicator(i) = (afHighestHigh(i) + afLowestLow(i)) / 2
			Next i
			
			' Clone makes an independent copy, so the two outputs do not share storage, and the
			' late-bound conversion back to Single() depends on Option Strict Off.
			afShortIndicator = afLongIndicator.Clone
			
			' Reports that both outputs carry the same series.
			bSeperateArrays = False
			GetEntryFilterData = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' After logging, the function returns its default False, so callers treat the data as
			' unavailable.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
End Class
