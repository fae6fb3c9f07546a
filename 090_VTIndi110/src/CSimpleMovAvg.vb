' Computes a simple moving average of the close and either draws it as a line over price or
' returns it as entry filter data. The constructor registers one Periods parameter, defaulting to
' 20, and one display line. Plot and GetEntryFilterData pass the same close series and the same
' period from mafParamValue(0) to the indicator library, so the drawn line and the filter series
' match.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CSimpleMovAvg
       Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Simple Moving Average", "SMA", "Simple moving average of the close.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
		InitializeParameters(1, New String() {"Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod}, _
		                     New Single() {20})
		InitializeDisplaySettings(1, New String() {"SMA"})
	End Sub

	Public Overrides Sub Plot( _
	ByVal oDP As CNSDPBase, _
	ByVal oIndicators As CIndicatorLibBase, _
	ByVal oPlot As CSystemPlotExBase, _
	ByVal oSignals As CVoteLineBase)

		Dim sSource As String = String.Empty
		Dim afResult() As Single
		Try
			With oDP
				' CInt turns the Single period into an integer and rounds halves to even, so 20.4
				' and 20.5 both give 20. The line is drawn over bars 0 to NumRec - 1 only when the
				' library call reports success.
				If oIndicators.indSimpleMovAvg(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afResult) = True Then
					oPlot.PlotPriceIndicator(0, .NumRec - 1, afResult, manLineColor(0), manLineStyle(0), manLineWidth(0))
				End If
			End With

		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			' Only exceptions the filter accepts are caught here. Others propagate. sSource, which
			' was handed to the filter, is appended after the stack trace in the logged text.
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Sub
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

		Dim sSource As String = String.Empty
		Try
			' Jumping past Return True leaves the function at its default False, with the reason
			' in sErrorDescription. A period of 0.5 fails and 1 passes. A caught exception also
			' falls through to False.
			If mafParamValue(0) < 1.0F Then sErrorDescription = "Periods cannot be less than one (1)." : GoTo ValidParameters_Exit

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
		Try
			With oDP
				GetEntryFilterData = oIndicators.indSimpleMovAvg(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
			End With
			' Both outputs now refer to one array, and bSeperateArrays False tells the caller so.
			' This runs whether or not the library call succeeded.
			afShortIndicator = afLongIndicator
			bSeperateArrays = False
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Function
End Class
