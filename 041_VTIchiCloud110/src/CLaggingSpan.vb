' Produces the lagging span by moving each closing price earlier by the lag, so the value at bar i
' is the close of bar i plus the lag. GetEntryFilterData fills that series and copies it into the
' short output. Plot draws only the bars that have a source close. ValidParameters rejects only a
' negative lag.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CLaggingSpan
	Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Ichi Lagging Span", "IC_LAG", "The close plotted the lag number of bars back.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
		' Lag is an integer parameter with a default of 26, read at index 0 by Plot and
		' GetEntryFilterData.
		InitializeParameters(1, New String() {"Lag"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {26})
		InitializeDisplaySettings(1, New String() {"Lagging Span"})
	End Sub
	
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			
			' A lag of 0 passes and reproduces the close series unchanged.
			If ParameterValue(0) < 0 Then
				sErrorDescription = "Invalid Lag."
				ValidParameters = False
				Exit Function
			End If
			
			ValidParameters = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' If the filter accepts the exception, it is logged and the function returns its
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
			
			' Must be the same lag that GetEntryFilterData uses, so the drawn range ends at the
			' last filled bar.
			nShift = CInt(ParameterValue(0))
			
			ReDim afLongIndic(oDP.NumRec - 1)
			ReDim afShortIndic(oDP.NumRec - 1)
			
			If Not GetEntryFilterData(oDP, oIndicators, afLongIndic, afShortIndic, bSeperateArrays) Then Exit Sub
			
			' Draws bars 0 to NumRec-1-lag. With 100 bars and a lag of 26, that is 0 to 73, which
			' leaves out the trailing entries that have no later close.
			oPlot.PlotPriceIndicator(0, oDP.NumRec - 1 - nShift, afLongIndic, manLineColor(0), manLineStyle(0), manLineWidth(0))
			
			Exit Sub
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Sub
	
	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Dim sNativeStack As String = String.Empty
		
		Try
			Dim afTemp() As Single
			Dim i As Integer
			Dim nShift As Integer
			
			nShift = CInt(ParameterValue(0))
			
			ReDim afLongIndicator(oDP.NumRec - 1)
			ReDim afShortIndicator(oDP.NumRec - 1)
			
			afTemp = oDP.ArrClose
			' The loop stops lag bars before the end so that i plus the lag stays inside the close
			' data. The last lag entries keep the 0 set by ReDim.
			For i = 0 To oDP.NumRec - 1 - nShift
				' With a lag of 26, bar 0 receives bar 26's close and bar 73 receives bar 99's
				' close.
				afLongIndicator(i) = afTemp(i + nShift)
			Next i
			
			' The clone is an independent copy of the shifted closes, converted back to a Single
			' array at run time under Option Strict Off.
			afShortIndicator = afLongIndicator.Clone
			
			bSeperateArrays = False
			GetEntryFilterData = True
			
			Exit Function
			
		Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' A logged exception leaves the result at False, so Plot returns without drawing.
			modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
		
	End Function
	
End Class
