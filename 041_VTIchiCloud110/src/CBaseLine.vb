' Computes the midpoint of the rolling highest high and lowest low over a set number of periods
' and draws it as one price line. Plot asks GetEntryFilterData for the series. That method gets
' both rolling extremes from the indicator library, averages them bar by bar and returns the same
' values in both output arrays. ValidParameters guards the single Periods parameter, and
' CIchiCloud reuses GetEntryFilterData with its own period counts for its spans. Exceptions that
' pass the native-exception filter are logged and not rethrown.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CBaseLine
	Inherits CIndicatorBase

	''' <summary>
	''' Registers one period-type parameter, Periods, with a default of 26, and one display line
	''' whose colour, style and width at index 0 are what Plot reads.
	''' </summary>
	Public Sub New()
		InitializeDescription("Ichi Base Line", "IC_BASE", "Midpoint of the highest high and the lowest low over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
		InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {26})
		InitializeDisplaySettings(1, New String() {"Base Line"})
	End Sub
	
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			
			' Periods of 0 or 1 are refused with a message, and 2 or more pass. The test is on the
			' raw Single, so a value such as 1.5 is also refused.
			If ParameterValue(0) < 2 Then
				sErrorDescription = "Invalid Periods."
				ValidParameters = False
				Exit Function
			End If
			
			ValidParameters = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' Reached only when the filter accepts the exception, and the function then returns
			' its default result, False, so callers see the parameters as invalid.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Dim sNativeStack As String = String.Empty
		Dim AFLongIndicator() As Single
		Dim AFShortIndicator() As Single
		Dim bSeperateArrays As Boolean
		
		Try
			
			' GetEntryFilterData resizes both arrays again through its ByRef parameters, so these
			' sizes are only a starting shape.
			ReDim AFLongIndicator(oDP.NumRec - 1)
			ReDim AFShortIndicator(oDP.NumRec - 1)
			
			' On failure nothing is drawn. The short array is filled but never plotted, because it
			' carries the same values as the long one.
			If Not GetEntryFilterData(oDP, oIndicators, AFLongIndicator, AFShortIndicator, bSeperateArrays) Then Exit Sub
			
			' Draws from bar 0 to the last bar with no forward shift, using display slot 0.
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
			
			' CInt rounds half to even, so a stored 26.5 becomes 26.
			nPeriods = CInt(ParameterValue(0))
			
			ReDim afHighestHigh(oDP.NumRec - 1)
			ReDim afLowestLow(oDP.NumRec - 1)
			ReDim afLongIndicator(oDP.NumRec - 1)
			ReDim afShortIndicator(oDP.NumRec - 1)
			
			' Both rolling extremes run over all NumRec bars from bar 0. The library decides how
			' bars before a full window are filled, and a False from it ends this function with
			' False.
			If Not oIndicators.indHighestHigh(0, oDP.NumRec, oDP.ArrHigh, nPeriods, afHighestHigh) Then GetEntryFilterData = False : Exit Function
			If Not oIndicators.indLowestLow(0, oDP.NumRec, oDP.ArrLow, nPeriods, afLowestLow) Then GetEntryFilterData = False : Exit Function
			
			For i = 0 To oDP.NumRec - 1
				' Midpoint per bar: a highest high of 110 and a lowest low of 100 give 105.
				afLongIndicator(i) = (afHighestHigh(i) + afLowestLow(i)) / 2
			Next i
			
			' Array Clone gives a separate copy, so writing to one output does not change the
			' other. With Option Strict Off, the Object that Clone returns is converted back to a
			' Single array at run time.
			afShortIndicator = afLongIndicator.Clone
			
			' False tells callers that the long and short series are identical.
			bSeperateArrays = False
			GetEntryFilterData = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' A caught exception leaves the default result, False, so callers such as Plot and
			' CIchiCloud stop as they would on a library failure.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
End Class
