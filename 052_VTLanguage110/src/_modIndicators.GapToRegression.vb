' Exposes price-series indicators to the scripting layer as pairs of overloads, along with a
' single parameter-only entry for LNREG_SLOPE. Each parameter-only overload reads the open, high,
' low, close or volume arrays from SymbolData and hands them to its array overload. The array
' overload runs a moIndicators routine over the whole series. On success the result goes through
' CIndicatorLib.CleanData and is returned. On failure _SetVBAFailure(True) is raised and a
' zero-filled array as long as the input is returned. Exceptions that the native filter accepts
' are logged with a native backtrace, and the function then falls through to return Nothing.
Imports ZenveLor
Imports VTIndi110
Imports Editor

Partial Public Module _modIndicators

#Region " Declarations "

#End Region


#Region "gap_counter_down"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("GAP_DOWN", "", "Indicator", "50,2,3,14", "", "O,H,L,C", CProperty.enuLongsShorts.Shorts)> _
	Public Function GapCounterDown(nPeriods As Integer, _
							fValue As Single, _
							enuUnits As enuPriceUnit, _
							nATRPeriods As Integer) As Single()

		' Passed to modOTError.FilterNativeException in the When clause. Whatever it holds after
		' the filter runs is appended to the log text in the Catch block, so the log can carry
		' native stack details alongside the managed stack trace.
		Dim nativeBacktrace As String = String.Empty

		Try
			' Forwards the four SymbolData series in open, high, low, close order, which matches
			' the array overload's parameter order, together with the caller's settings.
			Return GapCounterDown(SymbolData.ArrOpen(), SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), nPeriods, fValue, enuUnits, nATRPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			' No value is returned on this path, so the caller receives Nothing instead of an
			' array. If the filter returns False, the exception is not caught here and keeps
			' propagating.
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("GAP_DOWN", "", "Indicator", "50,2,3,14", "", "O,H,L,C", CProperty.enuLongsShorts.Shorts)> _
	Public Function GapCounterDown(afOpen As Single(), _
						afHigh As Single(), _
						afLow As Single(), _
						afClose As Single(), _
						nPeriods As Integer, _
						fValue As Single, _
						enuUnits As enuPriceUnit, _
						nATRPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Start index 0 and an end equal to the series length ask the routine to cover every
			' bar.
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim bIsOverlay As Boolean
			Dim bIsUpper As Boolean
			Dim afRet As Single()

			' The open series alone sets the length of the run and of the fallback array, so the
			' other three arrays are expected to be at least as long.
			nEnd = afOpen.Length
			' GAP_DOWN sends bIsOverlay False and bIsUpper True. GAP_UP sends the opposite pair.
			' These two flags are the only inputs that differ between the two gap functions.
			bIsOverlay = False
			bIsUpper = True
			' afRet starts unassigned and is left for indGapCounter to fill. The Boolean result
			' decides whether that output is used or replaced.
			If moIndicators.indGapCounter(nStart, nEnd, afOpen, afHigh, afLow, afClose, nPeriods, fValue, enuUnits, nATRPeriods, bIsOverlay, bIsUpper, afRet) Then
				' When CleanData returns False, the failure flag is set but afRet is still
				' returned as it is.
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				' The routine reported failure, so the script side is flagged before a placeholder
				' series is built.
				_SetVBAFailure(True)
				' The placeholder keeps the bar count, so callers that index by bar still see a
				' full-length series. For example, 250 open values give indices 0 to 249, all
				' zero. Empty input gives ReDim afRet(0 To -1), which is a zero-length array.
				ReDim afRet(0 To afOpen.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "gap_counter_up"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("GAP_UP", "", "Indicator", "50,2,3,14", "", "O,H,L,C", CProperty.enuLongsShorts.Shorts)> _
	Public Function GapCounterUp(nPeriods As Integer, _
							fValue As Single, _
							enuUnits As enuPriceUnit, _
							nATRPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Same forwarding as GAP_DOWN's parameter-only overload. The only difference is which
			' array overload it reaches.
			Return GapCounterUp(SymbolData.ArrOpen(), SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), nPeriods, fValue, enuUnits, nATRPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("GAP_UP", "", "Indicator", "50,2,3,14", "", "O,H,L,C", CProperty.enuLongsShorts.Shorts)> _
	Public Function GapCounterUp(afOpen As Single(), _
						afHigh As Single(), _
						afLow As Single(), _
						afClose As Single(), _
						nPeriods As Integer, _
						fValue As Single, _
						enuUnits As enuPriceUnit, _
						nATRPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim bIsOverlay As Boolean
			Dim bIsUpper As Boolean
			Dim afRet As Single()

			nEnd = afOpen.Length
			' These flags are the reverse of GAP_DOWN's: overlay True, upper False.
			bIsOverlay = True
			bIsUpper = False
			' Passes the literals 0 and afOpen.Length directly. These equal nStart and nEnd, so
			' the run still covers the whole series.
			If moIndicators.indGapCounter(0, afOpen.Length, afOpen, afHigh, afLow, afClose, nPeriods, fValue, enuUnits, nATRPeriods, bIsOverlay, bIsUpper, afRet) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				' Same fallback rule as the gap-down path: a zero array whose length matches the
				' open series.
				ReDim afRet(0 To afOpen.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "hhv"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("HHV", "VTIndi110.CHighestHigh", "Indicator", "", "", "H", CProperty.enuLongsShorts.Shorts)> _
	Public Function HighestHigh(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' HHV reads only the high series.
			Return HighestHigh(SymbolData.ArrHigh(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("HHV", "VTIndi110.CHighestHigh", "Indicator", "", "", "H", CProperty.enuLongsShorts.Shorts)> _
	Public Function HighestHigh(afData As Single(), _
						nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()

			' The end index is the data length, so the routine scans every bar of afData with a
			' window of nPeriods.
			nEnd = afData.Length
			If moIndicators.indHighestHigh(nStart, nEnd, afData, nPeriods, afRet) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				' A failed HHV still yields one zero per input bar, not Nothing.
				ReDim afRet(0 To afData.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "inertia"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("INERTIA", "VTIndi110.CInertia", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.Shorts)> _
	Public Function Inertia(nRVIPeriods As Integer, _
							nStdDevs As Integer, _
							nMovAvgPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Inertia reads only high and low. The three settings are forwarded in the order RVI
			' periods, standard deviations, moving-average periods.
			Return Inertia(SymbolData.ArrHigh(), SymbolData.ArrLow(), nRVIPeriods, nStdDevs, nMovAvgPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("INERTIA", "VTIndi110.CInertia", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.Shorts)> _
	Public Function Inertia(afHigh As Single(), _
						afLow As Single(), _
						nRVIPeriods As Integer, _
						nStdDevs As Integer, _
						nMovAvgPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()

			' The high series sets both the run length and the fallback length, so afLow is
			' expected to match it.
			nEnd = afHigh.Length
			' Argument order must stay nRVIPeriods, nStdDevs, nMovAvgPeriods. Swapping the
			' integers would compile but feed the routine the wrong settings.
			If moIndicators.indInertia(nStart, nEnd, afHigh, afLow, nRVIPeriods, nStdDevs, nMovAvgPeriods, afRet) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				ReDim afRet(0 To afHigh.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "klt_lower"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("KLT_LOWER", "VTIndi110.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.Longs)> _
	Public Function KeltnerChannelLower(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' KLT_LOWER shares the high, low and close inputs with KLT_UPPER. Each call computes
			' the full channel.
			Return KeltnerChannelLower(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("KLT_LOWER", "VTIndi110.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.Longs)> _
	Public Function KeltnerChannelLower(afHigh As Single(), _
							afLow As Single(), _
							afClose As Single(), _
							nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()
			' Receives the upper band, which this function discards.
			Dim afUpper As Single()

			nEnd = afHigh.Length
			' indKeltnerChannel fills two outputs: upper band first, then lower band. This
			' overload puts the lower band into afRet by passing it in the second output slot.
			If moIndicators.indKeltnerChannel(nStart, nEnd, afHigh, afLow, afClose, nPeriods, afUpper, afRet) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				' On failure, only the returned lower band is replaced with zeros. The discarded
				' upper array is left untouched.
				ReDim afRet(0 To afHigh.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "klt_upper"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("KLT_UPPER", "VTIndi110.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.None)> _
	Public Function KeltnerChannelUpper(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Forwards the same three series as the lower-band entry. Only the output slot taken
			' differs.
			Return KeltnerChannelUpper(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("KLT_UPPER", "VTIndi110.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.None)> _
	Public Function KeltnerChannelUpper(afHigh As Single(), _
							afLow As Single(), _
							afClose As Single(), _
							nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()
			' Receives the lower band, which this function discards.
			Dim afLower As Single()

			nEnd = afHigh.Length
			' Here afRet is in the first output slot, so the upper band is returned. Exchanging
			' afRet and afLower would silently return the other band.
			If moIndicators.indKeltnerChannel(nStart, nEnd, afHigh, afLow, afClose, nPeriods, afRet, afLower) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				ReDim afRet(0 To afHigh.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "kvo"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("KVO", "VTIndi110.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.Shorts)> _
	Public Function KlingerOscillator(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Klinger is the only indicator here that also pulls SymbolData.ArrVolume.
			Return KlingerOscillator(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), SymbolData.ArrVolume(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("KVO", "VTIndi110.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.Shorts)> _
	Public Function KlingerOscillator(afHigh As Single(), _
						afLow As Single(), _
						afClose As Single(), _
						afVolume As Single(), _
						nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()
			' Receives the routine's second output. It is ignored here and is the series that
			' KVO_TRIGGER returns.
			Dim afHist As Single()

			' Unlike the other indicators, the end passed here is the last index, not the count.
			' For 100 closes, nEnd is 99, while the fallback below still allocates 100 elements.
			nEnd = afClose.Length - 1
			' indKlingerOscillator takes nPeriods before the arrays, unlike the other routines.
			' The oscillator comes back in the first output and is the one returned.
			If moIndicators.indKlingerOscillator(nStart, nEnd, nPeriods, afHigh, afLow, afClose, afVolume, afRet, afHist) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				' The fallback is sized from the close series, the same series used to derive
				' nEnd.
				ReDim afRet(0 To afClose.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "kvo_trigger"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("KVO_TRIGGER", "VTIndi110.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.Both)> _
	Public Function KlingerOscillatorTrigger(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Same inputs as KVO. Only the selected output differs.
			Return KlingerOscillatorTrigger(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), SymbolData.ArrVolume(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("KVO_TRIGGER", "VTIndi110.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.Both)> _
	Public Function KlingerOscillatorTrigger(afHigh As Single(), _
						afLow As Single(), _
						afClose As Single(), _
						afVolume As Single(), _
						nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afKlingerOscillator As Single()
			Dim afTrigger As Single()

			' Uses the same last-index convention as KVO, so both Klinger entries give the routine
			' identical ranges.
			nEnd = afClose.Length - 1
			' Same call as KVO, but this overload keeps the second output, afTrigger, and discards
			' the oscillator line.
			If moIndicators.indKlingerOscillator(nStart, nEnd, nPeriods, afHigh, afLow, afClose, afVolume, afKlingerOscillator, afTrigger) Then
				' Only the trigger array is cleaned, because it is the only one returned.
				If Not CIndicatorLib.CleanData(afTrigger) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				' The zero fallback replaces the trigger series, with a length equal to the close
				' count.
				ReDim afTrigger(0 To afClose.Length - 1)
			End If
			Return afTrigger
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "lnreg"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("LNREG", "VTIndi110.CLinearRegressionCurve", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
	Public Function LinearRegressionCurve(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' LNREG uses only the close series.
			Return LinearRegressionCurve(SymbolData.ArrClose(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("LNREG", "VTIndi110.CLinearRegressionCurve", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
	Public Function LinearRegressionCurve(afData As Single(), _
						nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()

			' The end index is the data length, so the curve is computed across every bar of
			' afData.
			nEnd = afData.Length
			' On success, afRet holds the regression curve for the whole range, and it is cleaned
			' before it is returned.
			If moIndicators.indLinearRegressionCurve(nStart, nEnd, afData, nPeriods, afRet) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				ReDim afRet(0 To afData.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "lnreg_line"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("LNREG_LINE", "VTIndi110.CLinearRegressionLine", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
	Public Function LinearRegressionLine(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' LNREG_LINE also reads only closes. It forwards to its own array overload and its own
			' routine.
			Return LinearRegressionLine(SymbolData.ArrClose(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function


	'instance function
	<COTLanguageFunctions(), _
	 CProperty("LNREG_LINE", "VTIndi110.CLinearRegressionLine", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
	Public Function LinearRegressionLine(afData As Single(), _
						nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			Dim nStart As Integer = 0
			Dim nEnd As Integer
			Dim afRet As Single()

			nEnd = afData.Length
			' indLinearRegressionLine uses the same start, end, data and period arguments as the
			' curve routine. The output it writes comes from a separate routine.
			If moIndicators.indLinearRegressionLine(nStart, nEnd, afData, nPeriods, afRet) Then
				If Not CIndicatorLib.CleanData(afRet) Then
					_SetVBAFailure(True)
				End If
			Else
				_SetVBAFailure(True)
				' A failed regression line still yields one zero per input bar.
				ReDim afRet(0 To afData.Length - 1)
			End If
			Return afRet
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region

#Region "lnreg_slope"
	'static member function
	<COTLanguageFunctions(), _
	 CProperty("LNREG_SLOPE", "VTIndi110.CLinearRegressionSlope", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
	Public Function LinearRegressionSlope(nPeriods As Integer) As Single()

		Dim nativeBacktrace As String = String.Empty

		Try
			' Forwards the close series and nPeriods to the two-argument LinearRegressionSlope
			' overload. If that overload throws and the filter accepts the exception, this entry
			' logs it and returns Nothing.
			Return LinearRegressionSlope(SymbolData.ArrClose(), nPeriods)
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeBacktrace)
			' Like the other parameter-only entries, this one logs with the native backtrace text
			' that the filter collected.
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeBacktrace, False)
		End Try

	End Function

#End Region


End Module
