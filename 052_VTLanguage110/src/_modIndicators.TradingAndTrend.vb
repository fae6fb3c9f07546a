' Exposes trend and trading-range indicators to the scripting language, most of them as a pair of
' overloads. One overload takes only periods, or nothing, and reads the current series from
' SymbolData. The other takes the series as arrays and does the work. The array overload passes
' the input to the matching moIndicators routine, which fills a result array, and
' CIndicatorLib.CleanData then post-processes that array. A failed computation or a failed clean
' raises the failure flag through _SetVBAFailure, while native exceptions accepted by
' FilterNativeException are logged instead of propagating.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110
Imports Editor

Imports ZenveLor.modAddIn

Partial Public Module _modIndicators

#Region "Private Declarations"

#End Region

#Region "Indicator Functions"

	''' <summary>
	''' Forecasts from a caller-supplied series rather than from SymbolData. It returns one value
	''' per input element when the native routine fails, and otherwise whatever array the routine
	''' produced after cleaning.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TSF", "VTIndi110.CTimeSeriesForecast", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TimeSeriesForecast(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

		' Starts empty; if the exception filter runs, whatever it places here is appended to the
		' log entry as native diagnostic text.
		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		' Everything that can raise, including the native call and the cleaning step, sits inside
		' this Try so that one filtered handler covers it.
		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afData.Length - 1

			' The routine receives the full range from index 0 and is expected to fill afResult; a
			' False return means no usable result was produced.
			If moIndicators.indTimeSeriesForecast(nStart, nEnd, nPeriods, afData, afResult) Then
				' A cleaning failure is flagged but the cleaned-or-not array is still returned, so
				' the caller gets data plus a failure signal.
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				' The failure is recorded first and execution carries on, so the function still
				' returns an array instead of Nothing.
				Call _SetVBAFailure(True)
				' ReDim to the last index gives one zero per input bar; for 5 input values,
				' afResult(4) holds five zeros, which keeps the output aligned bar for bar with
				' the input.
				ReDim afResult(afData.Length - 1)
			End If

			' Assigning the function name sets the return value; the Catch path never assigns it,
			' so a logged exception leaves the function returning Nothing.
			TimeSeriesForecast = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			' The filter runs before the stack unwinds, which is when exception pointers can be
			' read. If it returns False the exception is not caught here and propagates to the
			' caller. Err.Number and Err.Description reflect the caught exception inside this
			' block.
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Lower trading band over the current symbol: supplies the high and low series from SymbolData
	''' and defers all computation and failure handling to the array overload.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TB_LOWER", "VTIndi110.CPriceEnvelopes", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHOW_LONG)> _
	Public Function TradingBandLower(ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			' Any failure inside the array overload is already logged there, so this handler only
			' sees errors raised while fetching the series.
			TradingBandLower = TradingBandLower(SymbolData.ArrHigh(), SymbolData.ArrLow(), nPeriods, fPercent)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Computes price envelopes from explicit high and low arrays and returns only the lower band.
	''' afLow is passed alongside afHigh, but only afHigh's length sizes the fallback array, so the
	''' two inputs are assumed to be the same length.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TB_LOWER", "VTIndi110.CPriceEnvelopes", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHOW_LONG)> _
	Public Function TradingBandLower(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afUpper() As Single
		Dim afLower() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			' One native call produces both the upper and the lower band; afUpper is filled but
			' discarded here.
			If moIndicators.indPriceEnvelopes(nStart, nEnd, afHigh, afLow, nPeriods, fPercent, afUpper, afLower) Then
				' Only the lower band is cleaned, since it is the only array this overload
				' returns.
				If Not CIndicatorLib.CleanData(afLower) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				' The zero fallback is sized from afHigh: 10 highs give afLower(9), so ten zeros.
				ReDim afLower(afHigh.Length - 1)
			End If

			' Returns the lower envelope; on the Catch path this assignment is skipped and the
			' result stays Nothing.
			TradingBandLower = afLower

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Upper-band counterpart of the lower-band wrapper, reading the high and low series from
	''' SymbolData.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TB_UPPER", "VTIndi110.CPriceEnvelopes", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHOW_SHORT)> _
	Public Function TradingBandUpper(ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TradingBandUpper = TradingBandUpper(SymbolData.ArrHigh(), SymbolData.ArrLow(), nPeriods, fPercent)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Mirrors the lower-band overload, running the same envelope routine but keeping afUpper and
	''' discarding afLower.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TB_UPPER", "VTIndi110.CPriceEnvelopes", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHOW_SHORT)> _
	Public Function TradingBandUpper(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afUpper() As Single
		Dim afLower() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			' Because this duplicates the lower-band computation, calling both band functions runs
			' indPriceEnvelopes twice over the same data.
			If moIndicators.indPriceEnvelopes(nStart, nEnd, afHigh, afLow, nPeriods, fPercent, afUpper, afLower) Then
				If Not CIndicatorLib.CleanData(afUpper) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				' On failure the upper band becomes zeros sized to the high series, matching the
				' lower-band fallback.
				ReDim afUpper(afHigh.Length - 1)
			End If

			TradingBandUpper = afUpper

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Forwards two period lengths together with the high, low and close series of the current
	''' symbol.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRCI", "VTIndi110.CTradingChannelIndex", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TradingChannelIndex(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TradingChannelIndex = TradingChannelIndex(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), nPeriods1, nPeriods2)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Channel index from explicit high, low and close arrays, using two period lengths. The result
	''' length on failure follows afHigh only.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRCI", "VTIndi110.CTradingChannelIndex", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TradingChannelIndex(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			' Both period counts go through unchanged; any check on their range is left to the
			' native routine, whose False return leads to the zero fallback.
			If moIndicators.indTradingChannelIndex(nStart, nEnd, afHigh, afLow, afClose, nPeriods1, nPeriods2, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afHigh.Length - 1)
			End If

			TradingChannelIndex = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Takes no parameters at all; the range is built purely from the current symbol's high and low
	''' series.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRA", "VTIndi110.CTradingRange", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TradingRange() As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TradingRange = TradingRange(SymbolData.ArrHigh(), SymbolData.ArrLow())

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Combines high and low arrays bar by bar in the native routine, with no period length. A
	''' False return yields a zero series the length of afHigh.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRA", "VTIndi110.CTradingRange", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TradingRange(ByVal afHigh() As Single, ByVal afLow() As Single) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			' afResult is not allocated before this call; the routine supplies it on success, and
			' only the failure branch allocates it here.
			If moIndicators.indTradingRange(nStart, nEnd, afHigh, afLow, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afHigh.Length - 1)
			End If

			TradingRange = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Reads high, low and close for the current symbol and delegates to the three-array overload.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRC", "VTIndi110.CTradingRangeToClose", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TradingRangeToClose() As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TradingRangeToClose = TradingRangeToClose(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose())

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Relates each bar's close to its high-low range in the native routine. The same clean-or-flag
	''' and zero-fallback pattern as the other array overloads applies.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRC", "VTIndi110.CTradingRangeToClose", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TradingRangeToClose(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			' Three parallel arrays are passed; if afLow or afClose were shorter than afHigh, the
			' range handed over would exceed them.
			If moIndicators.indTradingRangeToClose(nStart, nEnd, afHigh, afLow, afClose, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afHigh.Length - 1)
			End If

			TradingRangeToClose = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Uses only the close series of the current symbol, with two period lengths.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRII", "VTIndi110.CTrendIntensityIndex", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TrendIntensityIndex(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TrendIntensityIndex = TrendIntensityIndex(SymbolData.ArrClose(), nPeriods1, nPeriods2)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Intensity index over a single series with two periods. On failure, for 20 inputs it returns
	''' afResult(19), that is twenty zeros.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRII", "VTIndi110.CTrendIntensityIndex", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TrendIntensityIndex(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afData.Length

			' The argument order here is data before periods, unlike the envelope and channel
			' routines, which take periods after the price arrays.
			If moIndicators.indTrendIntensityIndex(nStart, nEnd, afData, nPeriods1, nPeriods2, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afData.Length - 1)
			End If

			TrendIntensityIndex = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Single-period wrapper over the close series; the computation lives in the array overload
	''' below.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRIX", "VTIndi110.CTrix", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TripleExponentialAverage(ByVal nPeriods As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TripleExponentialAverage = TripleExponentialAverage(SymbolData.ArrClose(), nPeriods)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Triple-smoothed average of afData for one period length, returned per bar. A native failure
	''' gives zeros, and a cleaning failure still returns the computed values.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRIX", "VTIndi110.CTrix", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TripleExponentialAverage(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afData.Length

			If moIndicators.indTrix(nStart, nEnd, afData, nPeriods, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afData.Length - 1)
			End If

			TripleExponentialAverage = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Momentum of the triple-smoothed average over the close series of the current symbol.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRIX_MOM", "VTIndi110.CTrixMomentum", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TrixMomentum(ByVal nPeriods As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TrixMomentum = TrixMomentum(SymbolData.ArrClose(), nPeriods)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Same shape as the triple average overload but calls indTrixMomentum; on failure the zero
	''' array has afData.Length elements.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TRIX_MOM", "VTIndi110.CTrixMomentum", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TrixMomentum(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afData.Length

			If moIndicators.indTrixMomentum(nStart, nEnd, afData, nPeriods, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afData.Length - 1)
			End If

			TrixMomentum = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Parameterless; a per-bar value is derived from the current symbol's high, low and close
	''' series.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TYPICAL", "VTIndi110.CTypicalPrice", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TypicalPrice() As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			TypicalPrice = TypicalPrice(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose())

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Per-bar combination of high, low and close computed natively, with no period length, so the
	''' only failure sources are the routine's result and cleaning.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("TYPICAL", "VTIndi110.CTypicalPrice", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function TypicalPrice(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			If moIndicators.indTypicalPrice(nStart, nEnd, afHigh, afLow, afClose, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afHigh.Length - 1)
			End If

			TypicalPrice = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Passes three period lengths and the high, low and close series of the current symbol to the
	''' array overload.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("ULT", "VTIndi110.CUltimateOscillator", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function UltimateOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			UltimateOscillator = UltimateOscillator(SymbolData.ArrHigh(), SymbolData.ArrLow(), SymbolData.ArrClose(), nPeriods1, nPeriods2, nPeriods3)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Oscillator from explicit high, low and close arrays with three period lengths. It follows
	''' the same fallback rules, sized from afHigh.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("ULT", "VTIndi110.CUltimateOscillator", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function UltimateOscillator(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

		Dim sNativeInfo As String = String.Empty
		Dim afResult() As Single

		Try
			Dim nEnd As Integer
			Dim nStart As Integer = 0

			nEnd = afHigh.Length

			' All three periods go to the routine in the order given; swapping them changes the
			' result, since nothing here reorders or validates them.
			If moIndicators.indUltimateOscillator(nStart, nEnd, afHigh, afLow, afClose, nPeriods1, nPeriods2, nPeriods3, afResult) Then
				If Not CIndicatorLib.CleanData(afResult) Then
					Call _SetVBAFailure(True)
				End If
			Else
				Call _SetVBAFailure(True)
				ReDim afResult(afHigh.Length - 1)
			End If

			UltimateOscillator = afResult

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

	''' <summary>
	''' Filter over the close series of the current symbol with a single period length.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("VHF", "VTIndi110.CVerticalHorizontalFilter", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHOW_BOTH)> _
	Public Function VerticalHorizontalFilter(ByVal nPeriods As Integer) As Single()

		Dim sNativeInfo As String = String.Empty

		Try
			' The close series from SymbolData is passed positionally ahead of nPeriods, matching
			' the data-first order of the other single-series calls.
			VerticalHorizontalFilter = VerticalHorizontalFilter(SymbolData.ArrClose(), nPeriods)

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

		End Try

	End Function

#End Region

End Module
