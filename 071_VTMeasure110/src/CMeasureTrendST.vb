' Computes the short trend reading by passing fixed MACD lengths (slow 15, fast 8) and a
' period-dependent full-scale divisor to the shared routines on CMeasureTrendLT, so the
' calculation itself lives there and this class only chooses the inputs. Transform, TransformAll
' and Plot each call GetFullScale on the data's period before delegating, and they keep no state
' between calls. Every override runs inside a Try whose filtered Catch logs the managed and native
' exception details. When that happens, the member returns its type's default value: False, 0 or
' Nothing.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The class and interface GUIDs are how COM clients find this measurement, so they must stay the
''' same for existing registrations to keep working.
''' </summary>
<ComClass("531E8DCA-F602-4EB2-B45C-89B72517C18E", "37291D57-D1FF-4321-9D47-0C411A64F472")> _
Public Class CMeasureTrendST
	Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        ' The long description matches the behaviour: the value is divided by a full scale that
        ' GetFullScale picks from the bar period.
        InitializeDescription("Trend (S)", "TrendS", "The MACD (8, 15) as a fraction of the close, scaled to the bar period.")
    End Sub

	''' <summary>
	''' Passed to CMeasureTrendLT as its first two arguments in all three delegating calls. Changing
	''' them changes the reading for Transform, TransformAll and Plot together.
	''' </summary>
	Private Const SLOW As Integer = 15
	Private Const FAST As Integer = 8

#Region "CMeasurementBase Overrides"
	''' <summary>
	''' If the filtered Catch logs an exception, the property returns Nothing.
	''' </summary>
	Public Overrides ReadOnly Property DisplayName() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				DisplayName = TL("Trend (S)")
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
	''' Both thresholds are 0, so zero is the only dividing line between a positive and a negative
	''' reading.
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
	''' fValue and fGhostValue are ByRef and are passed straight through, so CalculateTrend fills
	''' them. The Boolean it returns becomes this function's result, and a logged exception makes
	''' the result False.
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

			fFullScale = GetFullScale(oDP.Period)

			Transform = CMeasureTrendLT.CalculateTrend(SLOW, _
									   FAST, _
									   BARS_BACK, _
									   fFullScale, _
									   oDP, _
									   oIndicators, _
									   lRec, _
									   bCalculateMaxValue, _
									   dLastTick, _
									   fValue, _
									   fGhostValue)


		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			Exit Try
		End Try
	End Function

	''' <summary>
	''' CMeasureTrendLT.CalculateTransformAll takes afValues ByRef and fills it for the whole
	''' series, using the same lengths and scale as Transform so both paths agree.
	''' </summary>
	Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, _
										   ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
										   ByRef afValues() As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim fFullScale As Single

			fFullScale = GetFullScale(oDP.Period)

			TransformAll = CMeasureTrendLT.CalculateTransformAll(SLOW, _
								  FAST, _
								  BARS_BACK, _
								  fFullScale, _
								  oDP, _
								  oIndicators, _
								  afValues)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			Exit Try
		End Try
	End Function


	''' <summary>
	''' Only the first line's color, style and width are used. ColorTranslator.ToWin32 converts the
	''' managed color into the integer color value that the shared Plot routine takes.
	''' </summary>
	Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
							  ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
							  ByVal oPlot As ZenveLor.CSystemPlotExBase)
		Dim sNativeInfo As String = String.Empty
		Try

			Dim fFullScale As Single

			fFullScale = GetFullScale(oDP.Period)

			CMeasureTrendLT.Plot(SLOW, FAST, fFullScale, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub


#End Region

	''' <summary>
	''' Maps the bar period to the full-scale divisor. For example, a time-based, non-calculated
	''' 5-minute period gives 0.03, a daily period gives 0.2 and a tick period gives 0.01.
	''' </summary>
	Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
		Dim nCompression As Short
		Dim udtPeriodicity As ZenveLor.enuPeriodicity

		' Periods that are not time-based, or that are calculated, are scaled by their base
		' periodicity and compression, so such a period built on 1-minute bars gets 0.02.
		Select Case oPeriod.TimeBased AndAlso Not oPeriod.Calculated
			Case True
				udtPeriodicity = oPeriod.Periodicity
				nCompression = oPeriod.Compression
			Case False
				udtPeriodicity = oPeriod.BasePeriodicity
				nCompression = oPeriod.BaseCompression
		End Select

		Select Case udtPeriodicity
			Case ZenveLor.enuPeriodicity.enuPeriodYearly : GetFullScale = 0.2
			Case ZenveLor.enuPeriodicity.enuPeriodQuarterly : GetFullScale = 0.2
			Case ZenveLor.enuPeriodicity.enuPeriodMonthly : GetFullScale = 0.2
			Case ZenveLor.enuPeriodicity.enuPeriodWeekly : GetFullScale = 0.2
			Case ZenveLor.enuPeriodicity.enuPeriodDaily : GetFullScale = 0.2
			Case ZenveLor.enuPeriodicity.enuPeriodTicks : GetFullScale = 0.01
			' Only a 1-minute compression differs here. Every other minute compression, listed or
			' not, gives 0.03.
			Case ZenveLor.enuPeriodicity.enuPeriodMinutes
				Select Case nCompression
					Case 1 : GetFullScale = 0.02
					Case 5 : GetFullScale = 0.03
					Case 15 : GetFullScale = 0.03
					Case 30 : GetFullScale = 0.03
					Case 60 : GetFullScale = 0.03
					Case Else : GetFullScale = 0.03
				End Select
			' Any periodicity not listed above falls back to the daily-style scale of 0.2.
			Case Else : GetFullScale = 0.2
		End Select

	End Function

End Class
