' Holds the chart's date-range and scale properties and turns mouse-wheel notches into zoom or
' timeframe changes. MouseWheel either steps the multi-timeframe index or widens or narrows the
' visible bar count. Near a pixels-per-bar threshold it uses MouseWheelSwitchPoint to decide
' whether to move to the neighbouring timeframe's data provider, and caches each switch date in
' mcolSwitchDate by periodicity and compression. MouseWheelCalcNewAdjustment converts a left and
' right date into a bar-count adjustment for either provider, so the visible range carries across
' a switch. MouseWheelDisplayMTC then uses MultiTimeFrameRatio to decide whether the
' multi-timeframe overlay stays on. Setters for scale-related values call SetDirty, while the
' test-date, history-bar and debug setters only store the value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTProcess110.modProcess
Imports VTPatternEngine110.CPESymbolEvents
Imports ZenveLor.modBase
Imports ZenveLor.CNSAnalysis
Imports VTProcess110
Imports VTVotingEngine110
Imports VTGraphs110.CGCustomCharting
Imports VTGraphs110
Imports VTTextBox110

Partial Public Class CChart
	Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

#Region "Class Members"
	''' <summary>
	''' Raised by MouseWheel when zooming crosses into the neighbouring provider, carrying that
	''' provider's periodicity and compression.
	''' </summary>
	Public Event SetTimeframe As SetTimeframeEventHandler
#End Region


#Region "Public Properties"

	''' <summary>
	''' Any nonzero offset releases the autoscale lock so the price scale is recalculated; setting
	''' it back to zero leaves the lock as it is. SetDirty runs on every assignment, even when the
	''' value is unchanged.
	''' </summary>
	Public Property AdjustPriceOffset() As Single
		Get
			Return mfAdjustPriceOffset
		End Get
		Set(ByVal Value As Single)
			mfAdjustPriceOffset = Value
			If mfAdjustPriceOffset <> 0 Then mbLockAutoScale = False
			SetDirty("AdjustPriceOffset")
		End Set
	End Property

	Public Property BacktestMarksVisible() As Boolean
		Get
			Dim sTrace As String = String.Empty

			' When FilterNativeException accepts the exception, it is logged with the native trace
			' and the getter falls through, returning the default value of its type.
			Try

				Return mbBacktestMarksVisible

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Boolean)

			mbBacktestMarksVisible = Value

		End Set
	End Property

	Public Property BacktestStart() As Date
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mdBacktestStart

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Date)

			mdBacktestStart = Value

		End Set
	End Property

	Public Property BacktestEnd() As Date
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mdBacktestEnd

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Date)

			mdBacktestEnd = Value

		End Set
	End Property

	Public Property ForwardTestMarksVisible() As Boolean
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mbForwardTestMarksVisible

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Boolean)

			mbForwardTestMarksVisible = Value

		End Set
	End Property

	Public Property ForwardTestStart() As Date
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mdForwardTestStart

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Date)

			mdForwardTestStart = Value

		End Set
	End Property

	Public Property ForwardTestEnd() As Date
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mdForwardTestEnd

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Date)

			mdForwardTestEnd = Value

		End Set
	End Property

	Public Property HistoryBarDate() As Date
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mdHistoryBarDate

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Date)

			' The comparison only skips a redundant assignment; unlike LogScale, no SetDirty
			' follows, so nothing is marked for redraw here.
			If mdHistoryBarDate <> Value Then
				mdHistoryBarDate = Value
			End If

		End Set
	End Property

	Public Property HistoryBarVisible() As Boolean
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mbHistoryBarVisible

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Boolean)

			If mbHistoryBarVisible <> Value Then
				mbHistoryBarVisible = Value
			End If

		End Set
	End Property

	Public Property LogScale() As Boolean
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mbLogScale

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Boolean)

			If mbLogScale <> Value Then
				mbLogScale = Value
				SetDirty("LogScale")
			End If

		End Set
	End Property

	Public Property DebugMode() As Boolean
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mbDebug

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try

		End Get
		Set(ByVal Value As Boolean)

			mbDebug = Value

		End Set
	End Property

	Public ReadOnly Property Picture() As IOTPicture
		Get
			Dim sTrace As String = String.Empty

			Try

				Return moPicture

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get
	End Property

	''' <summary>
	''' Only a chart drawn on a CGDIPlus surface can report a form. It returns the surface control's
	''' parent when that parent is a frmBase, and Nothing for any other picture type, a missing
	''' surface or parent, or a parent of another type.
	''' </summary>
	Public ReadOnly Property ParentForm() As IWindowInfo
		Get
			Dim sTrace As String = String.Empty

			Try
				' if not gdi image in chart then not interested

				If TypeOf moPicture Is VelnoMex.CGDIPlus Then

					' if form open with no controls, then can happen

					Dim ctlParent As Windows.Forms.Control = CType(moPicture, VelnoMex.CGDIPlus).Surface
					If ctlParent Is Nothing OrElse ctlParent.Parent Is Nothing Then
						Return Nothing
					End If

					If TypeOf ctlParent.Parent Is ZenveLor.frmBase Then
						Return CType(ctlParent.Parent, ZenveLor.frmBase)
					End If
				End If

				' else return nothing

				Return Nothing

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get
	End Property

	Public ReadOnly Property SymbolInfo() As tSymbol
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mtSymbolInfo

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get
	End Property

	Public ReadOnly Property SymbolInfoPureSymbol() As tSymbol
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mtSymbolInfoPure

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get
	End Property


	Public ReadOnly Property Periodicity() As enuPeriodicity
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mnPeriodicity

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get
	End Property

	Public ReadOnly Property Compression() As Short
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mnCompression

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get
	End Property

	Public Property MultiTimeFrame() As Integer
		Get
			Dim sTrace As String = String.Empty

			Try

				Return mnMultiTimeframe

			Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
			End Try


		End Get

		Set(ByVal Value As Integer)

			' MouseWheel steps this index by one per notch, and MouseWheelDisplayMTC sets it to -1
			' or 0; only a real change marks the chart dirty.
			If mnMultiTimeframe <> Value Then
				mnMultiTimeframe = Value
				SetDirty("MultiTimeFrame")
			End If
		End Set


	End Property

#End Region

#Region "Implements"

	''' <summary>
	''' bMoreBars is True to show more bars (zoom out) and False to show fewer; nOriginalRec is the
	''' bar count put back when the wheel drives the multi-timeframe index instead of zooming.
	''' </summary>
	Public Sub MouseWheel(ByVal bMoreBars As Boolean, ByVal nOriginalRec As Integer)


		Dim sTrace As String = String.Empty

		Try
			' Every setting below is read from goGlobals.goIni, so without it the wheel does
			' nothing.
			If goGlobals Is Nothing OrElse goGlobals.goIni Is Nothing Then Exit Sub

			' user can control behavior if they want

			If Not goGlobals.goIni.LoadData("MTCMouseWheel", "MTZoom", False) Then
				' With MTZoom off, which is the default, each notch only shifts the
				' multi-timeframe index: up for more bars, down for fewer.
				mnMultiTimeframe += TIIf(bMoreBars, 1, -1)
				' restore to original setting when not handling the zoom
				NumRec = nOriginalRec
				SetDirty("MouseWheel: multitimeframe")

				Exit Sub
			End If

			' A locked zoom blocks the wheel unless MTZAutomatic (default True) allows it.
			If mbLockZoom AndAlso Not goGlobals.goIni.LoadData("MTCMouseWheel", "MTZAutomatic", True) Then Exit Sub

			Dim fRecIncrement As Single


			Dim bSwitchMTC As Boolean
			Dim sSwitchKey As String
			Dim dSwitchDate As Date
			Dim dLeftBarDate As Date
			Dim fNewNumRec As Single
			Dim oBaseDP As COTDPBase

			' -----------------------------------------------------------

			fRecIncrement = goGlobals.goIni.LoadData("MTCMouseWheel", "NumRecIncrement", 0.1F)

			' Zooming by wheel releases both locks, so later notches are not stopped by the zoom
			' lock and the scale can autoscale again.
			mbLockAutoScale = False
			LockZoom = False

			bSwitchMTC = False

			' The step is a fraction of the visible bar count. With 200 bars and the default 0.1
			' increment, zooming out adds 20; zooming in from 220 removes 220 × 0.1 / 1.1 = 20, so
			' an out-then-in pair returns to the start. CInt rounds, so small charts can produce
			' zero.
			Dim lNewRec As Integer = TIIf(bMoreBars, 1, -1) * CInt(Math.Abs((mlNumRec + mfAdjustDateScale) * TIIf(bMoreBars, fRecIncrement, fRecIncrement / (1 + fRecIncrement))))

			' Guarantees at least one bar of movement per notch.
			If lNewRec = 0 Then
				lNewRec = TIIf(bMoreBars, 1, -1)
			End If

			' need to be sure the basedp hasn't been changed for another chart

			oBaseDP = GetMultiTimeframeDP(moDP, False, TIIf(bMoreBars, 1, -1))

			' Without a neighbouring provider no switch is possible, and only the plain zoom step
			' is applied.
			If Not (oBaseDP Is Nothing) Then

				' where would the mainDP be at switch time

				MouseWheelCalcNewAdjustment(True, moDP, oBaseDP, mlNumRec, mfAdjustDateScale + lNewRec, mfAdjustDateOffset, mdRightDate, bMoreBars, dLeftBarDate, 0)

				' keyed by where the mainDP is now

				sSwitchKey = TIIf(bMoreBars, oBaseDP.Periodicity & "_" & oBaseDP.Compression, moDP.Periodicity & "_" & moDP.Compression)

				' The key is the +1-side provider in both directions: the base provider when
				' zooming out, the current one when zooming in. Zooming out from one provider and
				' zooming in from the provider above it therefore read the same entry. A cached
				' date is compared with the prospective left edge: zooming out switches once that
				' edge is earlier, and zooming in once it is later.
				If mcolSwitchDate.ContainsKey(sSwitchKey) Then

					' just use what we have

					dSwitchDate = mcolSwitchDate(sSwitchKey)
					bSwitchMTC = TIIf(bMoreBars, dLeftBarDate < dSwitchDate, dLeftBarDate > dSwitchDate)
				Else

					' calculate what we would need

					bSwitchMTC = MouseWheelSwitchPoint(oBaseDP, bMoreBars, fRecIncrement, dSwitchDate)

					' Only positive results are cached, so a check that does not switch is
					' repeated on the next notch.
					If bSwitchMTC Then
						mcolSwitchDate.Add(sSwitchKey, dSwitchDate)
					End If
				End If
			End If

			' On a switch, the bar count is recomputed in the new provider's bars from the switch
			' date to the right date, instead of adding lNewRec.
			If bSwitchMTC Then

				LockTimeFrame = True

				' calculate what numrec will be when we switch (keed by where the mainDP will be at time)

				MouseWheelCalcNewAdjustment(False, moDP, oBaseDP, mlNumRec, mfAdjustDateScale, mfAdjustDateOffset, mdRightDate, bMoreBars, dSwitchDate, fNewNumRec)

				' so that we match the original numrec at the switch time

				mfAdjustDateScale = fNewNumRec

				' change the timeframe

				' since the set timeframe sets mcolSwitchDate = nothing, set it here
				Dim saveColSwitchDate As SortedList(Of String, Date) = mcolSwitchDate
				' The handler receives the neighbouring provider's periodicity and compression;
				' the saved list is put back straight after so cached switch dates survive the
				' change.
				RaiseEvent SetTimeframe(oBaseDP.Periodicity, oBaseDP.Compression)
				mcolSwitchDate = saveColSwitchDate

				SetDirty("MouseWheel: ChangeTimeframe")
			Else

				mfAdjustDateScale += lNewRec

			End If

			' Clamp keeps at least one visible bar; for example, 5 bars with an adjustment of -7
			' becomes -4.
			If mlNumRec + mfAdjustDateScale < 1 Then
				mfAdjustDateScale = 1 - mlNumRec
			End If

			' Runs after the scale is final, because the overlay decision depends on the resulting
			' pixels per bar.
			MouseWheelDisplayMTC()

			RefreshGraphs()
			mbDirtyScale = True
			mbDirtyGraphs = True

		Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
		End Try

	End Sub

	''' <summary>
	''' Decides whether the next notch should move to oDP and returns the left-edge date to cache
	''' through dSwitchDate. It returns False when oDP is Nothing or when neither threshold is
	''' crossed.
	''' </summary>
	Private Function MouseWheelSwitchPoint(ByVal oDP As COTDPBase, ByVal bMoreBars As Boolean, ByVal fRecIncrement As Single, ByRef dSwitchDate As Date) As Boolean

		Dim fExtraRec As Single
		Dim fNumPixels As Single
		Dim fNumPixels2 As Single
		Dim nNumPixelsForSwitch As Integer

		If oDP Is Nothing Then Exit Function

		nNumPixelsForSwitch = goGlobals.goIni.LoadData("MTCMouseWheel", "PixelsToSwitch", 6)

		Dim lNewRec As Integer = TIIf(bMoreBars, 1, -1) * CInt(Math.Abs((mlNumRec + mfAdjustDateScale) * TIIf(bMoreBars, fRecIncrement, fRecIncrement / (1 + fRecIncrement))))
		If lNewRec = 0 Then lNewRec = TIIf(bMoreBars, 1, -1)

		' When zooming out, the left date assumes the step has been taken; when zooming in, it
		' stays at the current edge. fExtraRec receives the same range expressed in oDP's bars, as
		' an adjustment to mlNumRec.
		MouseWheelCalcNewAdjustment(True, moDP, oDP, mlNumRec, mfAdjustDateScale + TIIf(bMoreBars, lNewRec, 0), mfAdjustDateOffset, mdRightDate, bMoreBars, dSwitchDate, fExtraRec)

		' if I move to the calc extra rec, what will the pixels between bars be (with current dp)?

		lNewRec = TIIf(bMoreBars, 1, -1) * CInt(Math.Abs((mlNumRec + fExtraRec) * TIIf(bMoreBars, fRecIncrement, fRecIncrement / (1 + fRecIncrement))))
		If lNewRec = 0 Then lNewRec = TIIf(bMoreBars, 1, -1)
		' Under Option Strict Off a nonzero sum reads as True, so this only guards against
		' dividing by zero. fNumPixels is the bar spacing one more step away after switching to
		' oDP.
		If mlNumRec + lNewRec + fExtraRec Then
			fNumPixels = matScales(0).tDevScale.fWidth / (mlNumRec + fExtraRec + lNewRec)
		Else
			fNumPixels = matScales(0).tDevScale.fWidth
		End If

		' if I move back to what we have now, what will be the pixels between bars (with current dp)

		lNewRec = TIIf(bMoreBars, 1, -1) * CInt(Math.Abs((mlNumRec + mfAdjustDateScale) * TIIf(bMoreBars, fRecIncrement, fRecIncrement / (1 + fRecIncrement))))
		If lNewRec = 0 Then lNewRec = TIIf(bMoreBars, 1, -1)
		' fNumPixels2 is the spacing one more step away while staying on the current provider.
		If mlNumRec + lNewRec + mfAdjustDateScale Then
			fNumPixels2 = matScales(0).tDevScale.fWidth / (mlNumRec + mfAdjustDateScale + lNewRec)
		Else
			fNumPixels2 = matScales(0).tDevScale.fWidth
		End If

		' if we zoom in and the pixels are now too small (or zoom out and pixels are too big) then switch (we'll check the mtc here)

		If (bMoreBars And fNumPixels2 < nNumPixelsForSwitch) OrElse ((Not bMoreBars) And fNumPixels > nNumPixelsForSwitch) Then
			' Example: a 600-pixel plot with 100 bars, no adjustment and the 0.1 increment gives a
			' step of 10 and 600 / 110 ≈ 5.45 pixels, below the default of 6, so zooming out
			' switches.
			Return True
		End If

	End Function

	''' <summary>
	''' Turns the overlay on (-1) only when one bar of the -1 provider would still get at least
	''' MinMTCPixelsPerBar pixels; otherwise, or when MTCEnabled is off, it sets 0. Both values go
	''' through the MultiTimeFrame property, which marks the chart dirty on a change.
	''' </summary>
	Private Sub MouseWheelDisplayMTC()

		' if mtc is going to show lots of stuff when we change scale, can't do that, turn mtc off

		Dim fPixels2 As Single
		Dim fMultiTimeFrameRatio As Single
		Dim nLimitPixels As Integer
		Dim bMTCEnabled As Boolean

		bMTCEnabled = goGlobals.goIni.LoadData("MTCMouseWheel", "MTCEnabled", True)

		If bMTCEnabled Then

			nLimitPixels = goGlobals.goIni.LoadData("MTCMouseWheel", "MinMTCPixelsPerBar", 2)

			fMultiTimeFrameRatio = MultiTimeFrameRatio(-1, True)

			If mlNumRec + mfAdjustDateScale Then
				' Example: a ratio of 0.25 on 800 pixels with 100 bars gives 0.25 × 8 = 2 pixels,
				' which meets the default limit of 2 and keeps the overlay on.
				fPixels2 = fMultiTimeFrameRatio * matScales(0).tDevScale.fWidth / (mlNumRec + mfAdjustDateScale)
			Else
				fPixels2 = fMultiTimeFrameRatio * matScales(0).tDevScale.fWidth
			End If

			If fPixels2 >= nLimitPixels Then
				MultiTimeFrame = -1
			Else
				MultiTimeFrame = 0
			End If

		Else
			MultiTimeFrame = 0
		End If

	End Sub

	''' <summary>
	''' Works in two steps. It optionally finds the left date on the main provider from the right
	''' date, offset and bar count. It then counts bars between that left date and the right date on
	''' oDP and returns the difference from lNumRec. dLeftDate is an input when bFromRightDate is
	''' False.
	''' </summary>
	Private Shared Sub MouseWheelCalcNewAdjustment(ByVal bFromRightDate As Boolean, ByVal oMainDP As COTDPBase, ByVal oDP As COTDPBase, ByVal lNumRec As Integer,
		ByVal fCurrentAdjustDateScale As Single, ByVal fAdjustDateOffset As Single, ByVal dRightDate As Date, ByVal bMorebars As Boolean, ByRef dLeftDate As Date, ByRef fAdjustDateScale As Single)

		Dim lLeftBar As Integer
		Dim lRightBar As Integer
		Dim lNewRec As Integer

		' if from right date then we need to calculate the left date

		If bFromRightDate Then

			' CType rounds the Single offset and scale to the nearest integer. Example: right bar
			' 500, offset 0, 100 bars and scale 20 give left bar 381, an inclusive span of 120.
			lRightBar = oMainDP.TradePeriodPC.ConvertDateToTBO(dRightDate) - CType(fAdjustDateOffset, Integer)
			lLeftBar = lRightBar + 1 - (lNumRec + CType(fCurrentAdjustDateScale, Integer))

			dLeftDate = oMainDP.TradePeriodPC.ConvertTBOToDate(lLeftBar)

		End If

		' now calculate the new numrec

		lLeftBar = oDP.TradePeriodPC.ConvertDateToTBO(dLeftDate)
		' The same offset is subtracted in oDP's own bar units, so it counts bars of whichever
		' provider is passed in.
		lRightBar = oDP.TradePeriodPC.ConvertDateToTBO(dRightDate) - CType(fAdjustDateOffset, Integer)
		lNewRec = (lRightBar - lLeftBar) + 1
		' Negative when oDP needs fewer bars than lNumRec to cover the same dates.
		fAdjustDateScale = lNewRec - lNumRec

	End Sub

	''' <summary>
	''' Returns roughly how many bars of the smaller provider fit in one bar of the larger one,
	''' inverted for negative offsets. Offset zero, a missing provider or a zero count all give 1.
	''' </summary>
	Private Function MultiTimeFrameRatio(ByVal nMultiTimeframe As Integer, ByVal bValidDPsOnly As Boolean) As Single

		Dim oBaseDP As COTDPBase

		If nMultiTimeframe = 0 Then Return 1

		oBaseDP = GetMultiTimeframeDP(moDP, bValidDPsOnly, nMultiTimeframe)

		If oBaseDP Is Nothing Then

			' must need the current data

			Return 1
		End If

		' other situations - all we can just find which is bigger base or main and divide

		Dim dCheckDate As Date
		Dim dLastDate As Date
		Dim oBiggerDP As COTDPBase
		Dim oSmallerDP As COTDPBase

		oBiggerDP = CType(IIf(nMultiTimeframe > 0, oBaseDP, moDP), COTDPBase)
		oSmallerDP = CType(IIf(nMultiTimeframe > 0, moDP, oBaseDP), COTDPBase)

		If oBiggerDP.Periodicity = oSmallerDP.Periodicity Then

			' both intraday and same periodicity - blow it off
			MultiTimeFrameRatio = (1.0F * oBiggerDP.Compression) / oSmallerDP.Compression

		Else

			' otherwise use a month to see how many records (pretty approximate)

			dCheckDate = Now
			' The sample bar starts at the larger provider's next trade date from the 10th of the
			' current month, so the result can vary with the calendar.
			dCheckDate = New Date(dCheckDate.Year, dCheckDate.Month, 10)
			dCheckDate = oBiggerDP.TradePeriodPC.NextTradeDate(dCheckDate)

			dLastDate = oBiggerDP.TradePeriodPC.DateBarsAfter(dCheckDate, 1)

			MultiTimeFrameRatio = oSmallerDP.TradePeriodPC.NumTradeBarsBetween(dCheckDate, dLastDate)

		End If

		' Zero is replaced before the inversion, so -1 never yields an infinite ratio. Example: if
		' one larger bar spans 5 smaller bars, offset +1 gives 5 and -1 gives 0.2.
		If MultiTimeFrameRatio = 0 Then MultiTimeFrameRatio = 1
		If nMultiTimeframe < 0 Then MultiTimeFrameRatio = 1 / MultiTimeFrameRatio
	End Function
#End Region

End Class
