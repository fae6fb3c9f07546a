' Computes the standard deviation of the close over a Periods count and either draws it as an
' auto-scaled level indicator or returns it as entry filter data. Parameter 0 holds the period,
' defaults to 20, and must be at least 2 to pass ValidParameters. Plot and GetEntryFilterData make
' the same library call with the same inputs, so the drawn line and the filter series agree.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CStandardDev
       Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Standard Deviation", "STD", "The standard deviation of the close over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod}, _
		                     New Single() {20})
		InitializeDisplaySettings(1, New String() {"Standard Deviation"})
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
				' CInt rounds the Single period to the nearest integer, with halves going to even,
				' so 2.5 gives 2.
				If oIndicators.indStdDev(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afResult) = True Then
					' The result series is passed as the line and as both bound arrays, and then
					' as both arguments to the auto scale. No separate minimum or maximum series
					' is computed.
					oPlot.PlotFullIndicator(0, .NumRec - 1, afResult, manLineColor(0), manLineStyle(0), manLineWidth(0), afResult, afResult)
					oPlot.PlotFullScaleAuto(afResult, afResult)
				End If
			End With
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

		Dim sSource As String = String.Empty
		Try
			' A period of 1 fails here although the moving average accepts it, and 2 is the
			' smallest accepted value. Failing the check or catching an exception leaves the
			' default False.
			If mafParamValue(0) < 2.0F Then sErrorDescription = "Periods cannot be less than two (2)." : GoTo ValidParameters_Exit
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
				GetEntryFilterData = oIndicators.indStdDev(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
			End With
			' The short output is pointed at the same array only on success. On failure
			' afShortIndicator keeps whatever the caller passed in.
			If GetEntryFilterData = True Then afShortIndicator = afLongIndicator
			bSeperateArrays = False
		Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource) = True
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
		End Try
	End Function


End Class
