' Computes, for each bar, the percent change of its close against the close a set number of bars
' earlier, divided by a scale chosen from the bar period. The single parameter sets that bar count
' in mnNumBars, and both Transform and TransformAll read it and divide by GetFullScale. Transform
' handles one record and can also fill a ghost value from an earlier record. TransformAll fills a
' whole array, which Plot then draws. Exceptions that the filter accepts are logged, not raised.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelnoMex
Imports ZenveLor

<Microsoft.VisualBasic.ComClass("9A71D6DD-CFD2-4DFB-8FC2-A442F1D5E804", "9F58B04B-098B-4F4F-9518-9F201428A71A")> _
Public Class CMeasureNetPercentBar
Inherits ZenveLor.CMeasurementBase

    ''' <summary>
    ''' Assigning Parameter(0) goes through the setter, so mnNumBars starts at 1 rather than 0.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Net Percent (Bar)", "NetPercentBar", "The percent change of the close against the close the periods earlier, scaled to the bar period.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {1})
        Parameter(0) = 1
    End Sub

	Private mnNumBars As Integer

	'===============================================================
	Public Overrides ReadOnly Property DisplayName As String
		Get
			Dim sTASK As String = String.Empty
			'---------------------------------------------------------------

			Try
				Return TL("Net Percent (Bar)")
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
				' Only index 0 is mapped, so any other index returns the default of 0.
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
					' CInt rounds to the nearest whole number and sends ties to the even one, so
					' 2.5 becomes 2 and 3.5 becomes 4.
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
		Dim oTradePeriod As INSTradePeriodPC
		Dim fTemp As Single

		Try
			fValue = 0

			' Records 0 and 1, and records before mnNumBars, never get a value. fValue is zeroed
			' first, so every failed exit leaves 0 behind.
			If lRec <= 1 OrElse lRec < mnNumBars Then
				Transform = False
				Exit Function
			End If

			fFullScale = GetFullScale(oDP.Period)
			fClose = oDP.Close(lRec)
			' The earlier close is read directly except on the last record of minute data, which
			' alone goes through the time-ratio path.
			If (lRec < (oDP.NumRec - 1)) Or (oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes) Then
				fClosePreceding = oDP.Close(lRec - mnNumBars)
			Else
				' The time-ratio path also reads the close one bar before the offset, so that
				' index must be at least 1. With mnNumBars = 2 and lRec = 2 it would be 0, and the
				' record is rejected.
				If lRec - mnNumBars < 1 Then
					Transform = False
					Exit Function
				End If
				oTradePeriod = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)
				' The earlier close becomes whatever CalculateTimeRatio returns from the trade
				' period, the earlier bar's date, the last tick time and the closes before and at
				' the offset.
				fClosePreceding = CUtility.CalculateTimeRatio(oTradePeriod, oDP.Date(lRec - mnNumBars), dLastTick, oDP.Close(lRec - mnNumBars - 1), oDP.Close(lRec - mnNumBars))
			End If

			' A zero earlier close would divide by zero. A zero current close is refused here too,
			' and fValue stays 0.
			If fClosePreceding = 0 Or fClose = 0 Then
				Transform = False
				Exit Function
			End If

			' Example: a close of 105 against 100 on daily data gives 100 * 5 / 100 / 10 = 0.5. On
			' one-minute data the divisor is 0.5, giving 10.
			fValue = 100 * (fClose - fClosePreceding) / fClosePreceding / fFullScale

			If bCalculateMaxValue Then
				' The ghost value is this same calculation for the record BARS_BACK earlier.
				' Passing False stops the recursion after one level, and because the inner call
				' zeroes its output first, a rejected earlier record leaves the ghost at 0.
				Transform(oDP, oIndicators, lRec - BARS_BACK, False, dLastTick, fGhostValue, fTemp)
			Else
				fGhostValue = 0
			End If

			' Reached only when every check passed. An accepted exception skips this, so the
			' function returns False.
			Transform = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
		End Try
	End Function
	'===============================================================

	Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
		Dim sTASK As String = String.Empty
		'---------------------------------------------------------------
		Dim afClose() As Single
		Dim fFullScale As Single
		Dim lCount As Integer

		Try
			' Like Transform, this compares each close with the one mnNumBars bars before it. Bars
			' before mnNumBars and any bar whose earlier close is zero stay 0.
			ReDim afValues(oDP.NumRec - 1)
			' On the last minute bar this loop uses the raw earlier close, without Transform's
			' time-ratio step, so the two can differ for that record.
			afClose = oDP.ArrClose
			fFullScale = GetFullScale(oDP.Period)

			For lCount = mnNumBars To oDP.NumRec - 1
				If afClose(lCount - mnNumBars) <> 0 Then
					afValues(lCount) = 100 * (afClose(lCount) - afClose(lCount - mnNumBars)) / afClose(lCount - mnNumBars) / fFullScale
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
				' Drawing begins at record 1, so record 0 is not plotted. The same array is passed
				' for the values and for both extra series.
				oPlot.PlotFullIndicator(1, oDP.NumRec - 1, afValues, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValues, afValues)
				oPlot.PlotFullScaleAuto(afValues, afValues)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTASK)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTASK, False)
		End Try
	End Sub

	Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
		Dim nPeriodicity As ZenveLor.enuPeriodicity
		Dim nCompression As Short
		Dim bAsFixedRange As Integer

		' A time-based period that is not calculated is scaled by its own periodicity and
		' compression. Any other period uses its base periodicity and compression.
		bAsFixedRange = If(oPeriod.TimeBased AndAlso (Not oPeriod.Calculated), 1, 0)
		If bAsFixedRange <> 0 Then
			nPeriodicity = oPeriod.Periodicity
			nCompression = oPeriod.Compression
		Else
			nPeriodicity = oPeriod.BasePeriodicity
			nCompression = oPeriod.BaseCompression
		End If

		' The divisor is 0.5 for ticks and one-minute bars, 2 for every other minute compression,
		' and 10 for everything else. A 1% move therefore reads as 2, 0.5 or 0.1.
		Select Case nPeriodicity
			Case enuPeriodicity.enuPeriodHours
			GetFullScale = 10
			Case enuPeriodicity.enuPeriodSeconds
			GetFullScale = 10
			Case enuPeriodicity.enuPeriodMonthly
			GetFullScale = 10
			Case enuPeriodicity.enuPeriodWeekly
			GetFullScale = 10
			Case enuPeriodicity.enuPeriodDaily
			GetFullScale = 10
			Case enuPeriodicity.enuPeriodTicks
			GetFullScale = 0.5
			Case enuPeriodicity.enuPeriodMinutes
			Select Case nCompression
				Case 1
					GetFullScale = 0.5
				Case 5
					GetFullScale = 2
				Case 15
					GetFullScale = 2
				Case 30
					GetFullScale = 2
				Case 60
					GetFullScale = 2
				Case Else
					GetFullScale = 2
			End Select
			Case Else
			GetFullScale = 10
		End Select
	End Function
End Class
