' Measures velocity as the percent change of the close over MOM_BARS (3) bars, divided by a
' full-scale value that depends on the bar period. Transform computes one bar and can also compute
' a ghost value further back. TransformAll fills a whole array, and Plot builds the same series
' plus max and min arrays for drawing. On the last bar of minute data, Transform swaps the plain
' back close for one derived by CalculateTimeRatio from the two closes around that point and the
' last tick time. TransformAll and Plot always use the plain back close.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.enuPeriodicity
Imports VelnoMex.CUtility

''' <summary>
''' COM clients bind to these GUIDs, so they must stay fixed.
''' </summary>
<ComClass("31037EC7-062F-4214-AA35-1E94AF909D24", "B1829143-F8C3-47B0-B87C-748038353816")> _
Public Class CMeasureVelocity
	Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        InitializeDescription("Velocity", "Velocity", "The percent change of the close over 3 bars, scaled to the bar period.")
    End Sub

	''' <summary>
	''' This bar offset sets the lookback and the first index that can hold a value in every
	''' calculation below.
	''' </summary>
	Private Const MOM_BARS As Integer = 3

#Region "CMeasurementBase Overrides"

	Public Overrides ReadOnly Property DisplayName() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				' If the filtered Catch logs an exception, the property returns Nothing.
				DisplayName = TL("Velocity")
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	Public Overrides Property Parameter(ByVal nParameter As Short) As Single
		Get
			Dim sNativeInfo As String = String.Empty
			Try

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal Value As Single)
		End Set
	End Property

	''' <summary>
	''' Both thresholds are 0, so the sign of the value alone separates positive from negative
	''' readings.
	''' </summary>
	Public Overrides ReadOnly Property PositiveThreshold() As Single
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				PositiveThreshold = 0
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	Public Overrides ReadOnly Property NegativeThreshold() As Single
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				NegativeThreshold = 0
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' Returns True only after fValue is computed. Every early exit leaves fValue at 0 and the
	''' result False, and so does a logged exception.
	''' </summary>
	Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, _
										ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
										ByVal lRec As Integer, _
										ByVal bCalculateMaxValue As Boolean, _
										ByVal dLastTick As Date, _
										ByRef fValue As Single, _
										ByRef fGhostValue As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try

			Dim fFullScale As Single
			Dim fClose As Single
			Dim fCloseBack As Single
			Dim fThisValue As Single
			Dim oTradePeriod As ZenveLor.INSTradePeriodPC

			fValue = 0

			' The live-bar path below checks separately that lRec - 1 - MOM_BARS is a valid
			' index.
			If lRec < MOM_BARS Then Exit Function

			' A zero back close would make the division below divide by zero, so that bar is
			' skipped.
			If oDP.Close(lRec - MOM_BARS) = 0 Then Exit Function

			fFullScale = GetFullScale(oDP.Period)

			fClose = oDP.Close(lRec)
			' The plain back close is used for every bar except the last record of
			' minute-periodicity data, which is the bar that may still be forming at dLastTick.
			If lRec < oDP.NumRec - 1 Or oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes Then
				fCloseBack = oDP.Close(lRec - MOM_BARS)
			Else
				If lRec - MOM_BARS < 1 Then Exit Function
				oTradePeriod = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)
				fCloseBack = CalculateTimeRatio(oTradePeriod, _
												oDP.Date(lRec - MOM_BARS), _
												dLastTick, _
												oDP.Close(lRec - 1 - MOM_BARS), _
												oDP.Close(lRec - MOM_BARS))
			End If

			' For example, a close of 102 against a back close of 100 on daily bars (scale 10)
			' gives 100 * 2 / 100 / 10 = 0.2.
			fValue = 100 * (fClose - fCloseBack) / fCloseBack / fFullScale

			' The recursive call passes False, so it goes only one level deep. Its fValue is
			' written into fGhostValue, and its own ghost, which is set to 0, lands in fThisValue.
			' If lRec - BARS_BACK is below MOM_BARS, that call exits early and fGhostValue stays
			' 0.
			If bCalculateMaxValue Then
				Transform(oDP, oIndicators, lRec - BARS_BACK, False, dLastTick, fGhostValue, fThisValue)
			Else
				fGhostValue = 0
			End If

			Transform = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			Exit Try
		End Try
	End Function

	''' <summary>
	''' Returns False and leaves afValues untouched unless there are more than MOM_BARS records.
	''' Otherwise afValues is reallocated to NumRec entries.
	''' </summary>
	Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, _
											ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
											ByRef afValues() As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim fFullScale As Single
			Dim lRec As Integer

			If oDP.NumRec <= MOM_BARS Then Exit Function

			fFullScale = GetFullScale(oDP.Period)

			ReDim afValues(oDP.NumRec - 1)

			' Entries before MOM_BARS, and entries whose back close is zero, keep the 0 that ReDim
			' gave them.
			For lRec = MOM_BARS To oDP.NumRec - 1
				If oDP.Close(lRec - MOM_BARS) <> 0 Then
					afValues(lRec) = 100 * (oDP.Close(lRec) - oDP.Close(lRec - MOM_BARS)) / oDP.Close(lRec - MOM_BARS) / fFullScale
				End If
			Next

			TransformAll = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			Exit Try
		End Try
	End Function

	''' <summary>
	''' The loop has no NumRec guard of its own. With MOM_BARS or fewer records it never runs, and
	''' the arrays stay all zero.
	''' </summary>
	Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
							  ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
							  ByVal oPlot As ZenveLor.CSystemPlotExBase)
		Dim sNativeInfo As String = String.Empty
		Try

			Dim fFullScale As Single
			Dim afValues() As Single
			Dim afMaxValues() As Single
			Dim afMinValues() As Single
			Dim lRec As Integer

			fFullScale = GetFullScale(oDP.Period)

			ReDim afValues(oDP.NumRec - 1)
			ReDim afMaxValues(oDP.NumRec - 1)
			ReDim afMinValues(oDP.NumRec - 1)

			For lRec = MOM_BARS To oDP.NumRec - 1
				If oDP.Close(lRec - MOM_BARS) <> 0 Then
					afValues(lRec) = 100 * (oDP.Close(lRec) - oDP.Close(lRec - MOM_BARS)) / oDP.Close(lRec - MOM_BARS) / fFullScale
				End If
				' Each bar's max and min equal its value, so the auto full scale comes from the
				' series' own highs and lows.
				afMaxValues(lRec) = afValues(lRec)
				afMinValues(lRec) = afValues(lRec)
			Next

			' The full scale is set from the max and min arrays before the indicator is drawn from
			' index MOM_BARS to the last record.
			oPlot.PlotFullScaleAuto(afMaxValues, afMinValues)
			oPlot.PlotFullIndicator(MOM_BARS, oDP.NumRec - 1, afValues, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afMaxValues, afMinValues)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
#End Region

	''' <summary>
	''' Uses the same rule as CMeasureTrendST for choosing the own or base period, but with velocity
	''' divisors. Daily and longer periods give 10, ticks and 1-minute bars give 2, 5-minute bars
	''' give 3, and every other minute compression or unlisted periodicity gives 10.
	''' </summary>
	Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
		Dim nCompression As Short
		Dim udtPeriodicity As ZenveLor.enuPeriodicity

		Select Case oPeriod.TimeBased AndAlso Not oPeriod.Calculated
			Case True
				udtPeriodicity = oPeriod.Periodicity
				nCompression = oPeriod.Compression
			Case False
				udtPeriodicity = oPeriod.BasePeriodicity
				nCompression = oPeriod.BaseCompression
		End Select

		Select Case udtPeriodicity
			Case ZenveLor.enuPeriodicity.enuPeriodYearly : GetFullScale = 10
			Case ZenveLor.enuPeriodicity.enuPeriodQuarterly : GetFullScale = 10
			Case ZenveLor.enuPeriodicity.enuPeriodMonthly : GetFullScale = 10
			Case ZenveLor.enuPeriodicity.enuPeriodWeekly : GetFullScale = 10
			Case ZenveLor.enuPeriodicity.enuPeriodDaily : GetFullScale = 10
			Case ZenveLor.enuPeriodicity.enuPeriodTicks : GetFullScale = 2
			Case ZenveLor.enuPeriodicity.enuPeriodMinutes
				Select Case nCompression
					Case 1 : GetFullScale = 2
					Case 5 : GetFullScale = 3
					Case 15 : GetFullScale = 10
					Case 30 : GetFullScale = 10
					Case 60 : GetFullScale = 10
					Case Else : GetFullScale = 10
				End Select
			Case Else : GetFullScale = 10
		End Select

	End Function

End Class
