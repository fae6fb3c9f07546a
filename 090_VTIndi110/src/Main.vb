' Three standalone indicators, each calling one indicator-library routine over the full record
' range, from index 0 for NumRec records. Each either draws the result or returns it as an entry
' filter. The facilitation and mass indices share a private PlotIndicator that both Plot and
' GetEntryFilterData call; in the filter case, plotting is off and no plot object is passed. These
' two scale automatically from the series' own values, while the median price is drawn on the
' price chart, with its calculation written out in both public methods. Whenever a filter call
' succeeds, the long and short outputs are the same array.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Parameterless level indicator built from high, low and volume.
''' </summary>
Public NotInheritable Class CMarketFacilitationIndex : Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Market Facilitation Index", "MAFI", "The bar's range per unit of volume.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeDisplaySettings(1, New String() {"MFI"})
	End Sub

	''' <summary>
	''' With no parameters, every combination is valid.
	''' </summary>
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Const sPROCEDURE_NAME As String = "ValidParameters"
		Dim sBuf As String = String.Empty

		Try
			' Valid parameter combination
			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			' When the filter accepts an exception, it is logged and the function returns its
			' default False; otherwise the exception propagates.
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Function

	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Const sPROCEDURE_NAME As String = "Plot"
		Dim sBuf As String = String.Empty

		Try
			' Passing Nothing to a ByRef parameter gives the callee a temporary variable, so the
			' computed series is dropped after drawing.
			PlotIndicator(oDP, Nothing, oIndicators, oPlot, True)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub

	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Const sPROC_NAME As String = "GetEntryFilterData"
		Dim sBuf As String = String.Empty

		Try
			bSeperateArrays = False
			' oPlot is Nothing here, but bShouldPlot is False, so it is never dereferenced.
			If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
			afShortIndicator = afLongIndicator

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Function

	''' <summary>
	''' Returns False on empty data or a failed calculation. The same array is passed as the series,
	''' the minimum and the maximum, so the plot and its automatic scale span the data's own range.
	''' </summary>
	Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean
		Const sPROCEDURE_NAME As String = "PlotIndicator"

		Dim baRtnCalculated As Boolean

		If oDP.NumRec <= 0 Then Return False

		' Covers all records from index 0, unlike the breadth classes, which use a start and count
		' supplied by the library.
		baRtnCalculated = oIndicators.indMarketFacilitationIndex(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrVolume, afIndicator)

		If baRtnCalculated And bShouldPlot Then
			oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), afIndicator, afIndicator)
			oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
		End If

		PlotIndicator = baRtnCalculated
	End Function
End Class

''' <summary>
''' Price-based indicator, so it is drawn over the price bars with PlotPriceIndicator and gets no
''' separate scale.
''' </summary>
Public NotInheritable Class CMedianPrice : Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Median Price", "MP", "(high + low) / 2.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
		InitializeDisplaySettings(1, New String() {"Median Price"})
	End Sub

	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Const sPROCEDURE_NAME As String = "Plot"
		Dim sBuf As String = String.Empty

		Try
			Dim oNSDP As CNSDPBase = oDP
			Dim oIndicatorLib As CIndicatorLibBase = oIndicators
			Dim baRtnCalculated As Boolean
			Dim afIndicator() As Single

			' The series is drawn only if the library reports success; a failure draws nothing and
			' reports nothing to the caller.
			baRtnCalculated = oIndicatorLib.indMedianPrice(0, oNSDP.NumRec, oNSDP.ArrHigh, oNSDP.ArrLow, afIndicator)

			If baRtnCalculated Then
				oPlot.PlotPriceIndicator(0, oNSDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
			End If

			oNSDP = Nothing
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub

	''' <summary>
	''' No parameters, so every combination is valid.
	''' </summary>
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Const sPROCEDURE_NAME As String = "ValidParameters"
		Dim sBuf As String = String.Empty

		Try

			' Valid parameter combination
			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Function

	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Const sPROCEDURE_NAME As String = "GetEntryFilterData"
		Dim sBuf As String = String.Empty

		Try
			Dim oNSDP As CNSDPBase = oDP
			Dim oIndicatorLib As CIndicatorLibBase = oIndicators
			Dim baRtnCalculated As Boolean

			bSeperateArrays = False

			' The filter series is built from the high and low arrays.
			baRtnCalculated = oIndicatorLib.indMedianPrice(0, oNSDP.NumRec, oNSDP.ArrHigh, oNSDP.ArrLow, afLongIndicator)

			' On success the function returns True at once; on failure control falls past this
			' block and the function returns its default False.
			If baRtnCalculated Then
				afShortIndicator = afLongIndicator
				GetEntryFilterData = True
				Exit Function
			End If

			' Reached only on the failure path.
			oNSDP = Nothing
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Function
End Class

' <remarks>Developed by Donald Dorsey, the Mass Index uses the high-low range to identify trend reversals based on range expansions.</remarks>
Public NotInheritable Class CMassIndex : Inherits CIndicatorBase

	''' <summary>
	''' Two period parameters with defaults 9 and 25; their order must match the index constants
	''' below.
	''' </summary>
	Public Sub New()
		InitializeDescription("Mass Index", "MASSI", "The sum over the mass index periods of the ratio of two exponential averages of the high-low range.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(2, New String() {"Moving Average Periods", "Mass Index Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
		                     New Single() {9, 25})
		InitializeDisplaySettings(1, New String() {"Mass Index"})
	End Sub

	''' <summary>
	''' Positions of the two parameters in mafParamValue, matching the constructor's order.
	''' </summary>
	Private Const mnPARAM_MA_PERIODS As Integer = 0
	Private Const mnPARAM_MI_PERIODS As Integer = 1

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Const sPROCEDURE_NAME As String = "ValidParameters"
		Dim sBuf As String = String.Empty

		Try
			' Both periods must be at least 2; the first failing check sets the message and jumps
			' past Return True, so the result is False. Example: 9 and 1 passes the first test and
			' fails the second.
			If mafParamValue(mnPARAM_MA_PERIODS) < 2 Then
				sErrorDescription = "Moving Average Periods must be greater than one (1)"
				GoTo Block_Exit
			ElseIf mafParamValue(mnPARAM_MI_PERIODS) < 2 Then
				sErrorDescription = "Mass Index Periods must be greater than one (1)"
				GoTo Block_Exit
			End If

			' Valid parameter combination
			Return True

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
Block_Exit:
	End Function

	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Const sPROCEDURE_NAME As String = "Plot"
		Dim sBuf As String = String.Empty

		Try
			PlotIndicator(oDP, Nothing, oIndicators, oPlot, True)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub

	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Const sPROC_NAME As String = "GetEntryFilterData"
		Dim sBuf As String = String.Empty

		Try

			bSeperateArrays = False
			' The plot object is Nothing here, which works because plotting is off.
			If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
			afShortIndicator = afLongIndicator

			Return True

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Function
	''' <summary>
	''' Repeats the parameter checks, because Plot and GetEntryFilterData may run without
	''' validation. It then computes over all records from index 0 and, when requested, draws with
	''' an automatic scale from the data's own range.
	''' </summary>
	Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean
		Const sPROCEDURE_NAME As String = "PlotIndicator"

		Dim baRtnCalculated As Boolean

		' Do we have the correct  parameter value combo
		If mafParamValue(mnPARAM_MA_PERIODS) < 2 Then
			' A value such as 1.9 is rejected here even though CInt would round it to 2.
			Return False
		ElseIf mafParamValue(mnPARAM_MI_PERIODS) < 2 Then
			Return False
		End If

		' Calculate the indicator values
		baRtnCalculated = oIndicators.indMassIndex(0, oDP.NumRec, oDP.ArrHigh(), oDP.ArrLow(), CInt(mafParamValue(mnPARAM_MA_PERIODS)), CInt(mafParamValue(mnPARAM_MI_PERIODS)), afIndicator)

		' Should we plot the indicator too?
		If baRtnCalculated And bShouldPlot Then
			oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), afIndicator, afIndicator)
			oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
		End If

		' The result is the library's success flag, whether or not anything was drawn.
		PlotIndicator = baRtnCalculated
	End Function
End Class
