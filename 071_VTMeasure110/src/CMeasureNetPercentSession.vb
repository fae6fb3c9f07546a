' Computes the percent change of each bar's close against a daily close taken mnNumBars days
' before the daily record matched to the bar's date, divided by a fixed scale of 10. Transform and
' TransformAll both fetch the daily series through GetDP and find the day with FindRecordByDate.
' Transform works on one record and can add a ghost value from an earlier record. TransformAll
' fills the array that Plot draws. The single parameter sets mnNumBars, and exceptions that the
' filter accepts are logged rather than raised.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelnoMex
Imports ZenveLor

<Microsoft.VisualBasic.ComClass("9F16B3D6-E51D-4878-86FB-DF5C71F99615", "7647C61A-B8B5-49A6-AB06-4A837AECEC6F")> _
Public Class CMeasureNetPercentSession
Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        InitializeDescription("Net Percent (Session)", "NetPercentSession", "The percent change of the close against the daily close the periods before the bar's day.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {1})
        ' This assignment goes through the setter, so mnNumBars starts at 1.
        Parameter(0) = 1
    End Sub

	Private mnNumBars As Integer

	'===============================================================
	Public Overrides ReadOnly Property DisplayName As String
		Get
			Dim sTASK As String = String.Empty
			'---------------------------------------------------------------

			Try
				Return TL("Net Percent (Session)")
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
			End Try
		End Get
	End Property
	'===============================================================
	Public Overrides Property Parameter(ByVal nParameter As Short) As Single
		Get
			Dim sTASK As String = String.Empty
			'---------------------------------------------------------------

			Try
				Select Case nParameter
					Case 0
						Parameter = mnNumBars
					Case Else
				End Select
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
			End Try
		End Get
		Set(ByVal fValue As Single)
			Select Case nParameter
				Case 0
					' CInt rounds to the nearest whole number with ties to even, so 1.5 becomes 2
					' and 0.5 becomes 0.
					mnNumBars = CInt(fValue)
				Case Else
			End Select
		End Set
	End Property

	'===============================================================
	Public Overrides ReadOnly Property PositiveThreshold() As Single
		Get
			Dim sTASK As String = String.Empty
			'---------------------------------------------------------------

			Try
				PositiveThreshold = 0
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
			End Try
		End Get
	End Property
	'===============================================================
	Public Overrides ReadOnly Property NegativeThreshold() As Single
		Get
			Dim sTASK As String = String.Empty
			'---------------------------------------------------------------

			Try
				NegativeThreshold = 0
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
			End Try
		End Get
	End Property
	'===============================================================
	Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
		Dim sTASK As String = String.Empty
		'---------------------------------------------------------------
		Dim fFullScale As Single
		Dim fClose As Single
		Dim fClosePreceding As Single
		Dim lPrecPrec As Integer
		Dim oDaily As ZenveLor.CNSDPBase
		Dim fTemp As Single

		Try
			fValue = 0

			If lRec <= 1 Then
				Transform = False
				Exit Function
			End If

			' The daily series is requested on every call. With fewer than two daily records there
			' is no earlier day to compare.
			oDaily = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodDaily, 1)
			If (oDaily Is Nothing) OrElse (oDaily.NumRec < 2) Then
				Transform = False
				Exit Function
			End If

			' Example: with mnNumBars = 1, a bar whose date matches daily record 5 is compared
			' with daily record 4. A match at record 1 or lower, or an offset that would reach
			' below 0, is rejected.
			lPrecPrec = oDaily.FindRecordByDate(oDP.Date(lRec))
			If (lPrecPrec <= 1) OrElse ((lPrecPrec - mnNumBars) < 0) Then
				Transform = False
				Exit Function
			End If

			fClose = oDP.Close(lRec)

			fClosePreceding = oDaily.Close(lPrecPrec - mnNumBars)
			If fClosePreceding = 0 Or fClose = 0 Then
				Transform = False
				Exit Function
			End If

			' The bar series' periodicity and compression are passed in, but this GetFullScale
			' always returns 10. A close of 103 against 100 gives 100 * 3 / 100 / 10 = 0.3.
			fFullScale = GetFullScale(oDP.Periodicity, oDP.Compression)

			fValue = 100 * (fClose - fClosePreceding) / fClosePreceding / fFullScale
			If bCalculateMaxValue Then
				' The ghost is the same calculation for the record BARS_BACK earlier, with
				' recursion stopped after one level. If it has the opposite sign to fValue it is
				' cleared, so 0.3 with a ghost of -0.1 ends with a ghost of 0.
				Transform(oDP, oIndicators, lRec - BARS_BACK, False, dLastTick, fGhostValue, fTemp)
				If ((fValue > 0) And (fGhostValue < 0)) Or ((fValue < 0) And (fGhostValue > 0)) Then
					fGhostValue = 0
				End If
			Else : fGhostValue = 0
			End If

			Transform = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
		End Try
	End Function

	'===============================================================

	Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
		Dim sTASK As String = String.Empty
		'---------------------------------------------------------------
		Dim adtTime() As Date
		Dim afClose() As Single
		Dim fFullScale As Single
		Dim lCount As Integer
		Dim oDaily As ZenveLor.CNSDPBase
		Dim afClosePreceding() As Single
		Dim lPrecPrec As Integer

		Try
			' With no records the function returns before ReDim, so afValues keeps whatever the
			' caller passed in. A missing or too-short daily series returns False after ReDim,
			' which leaves an all-zero array.
			If oDP.NumRec <= 0 Then
				TransformAll = False
				Exit Function
			End If

			ReDim afValues(oDP.NumRec - 1)

			oDaily = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodDaily, 1)
			If (oDaily Is Nothing) OrElse (oDaily.NumRec < 2) Then
				TransformAll = False
				Exit Function
			End If

			fFullScale = GetFullScale(oDP.Periodicity, oDP.Compression)
			adtTime = oDP.ArrDate
			afClose = oDP.ArrClose
			afClosePreceding = oDaily.ArrClose
			For lCount = 0 To oDP.NumRec - 1
				' The offset is subtracted before the check, so only the resulting daily index is
				' tested against 0. Unlike Transform, bars at records 0 and 1, daily matches at 0
				' or 1, and zero current closes are still computed whenever that index is valid
				' and its close is nonzero.
				lPrecPrec = oDaily.FindRecordByDate(adtTime(lCount)) - mnNumBars
				If (lPrecPrec >= 0) AndAlso (afClosePreceding(lPrecPrec) <> 0) Then
					afValues(lCount) = 100 * (afClose(lCount) - afClosePreceding(lPrecPrec)) / afClosePreceding(lPrecPrec) / fFullScale
				End If
			Next lCount

			TransformAll = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
		End Try
	End Function

	'===============================================================
	Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)
		Dim sTASK As String = String.Empty
		'---------------------------------------------------------------
		Dim afValues() As Single

		Try
			If TransformAll(oDP, oIndicators, afValues) Then
				' Drawing starts at record 0, because TransformAll can produce values from the
				' first bar.
				oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afValues, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValues, afValues)
				oPlot.PlotFullScaleAuto(afValues, afValues)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
		End Try
	End Sub

	Private Function GetFullScale(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
	ByVal nCompression As Short) As Single
		' Both arguments are ignored, so every periodicity and compression gets the same divisor.
		GetFullScale = 10
	End Function
End Class
