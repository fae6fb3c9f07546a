Option Strict On
Option Explicit On

Imports ZenveLor

Public Module modGroupCalculations

	''' <summary>
	''' Starting level of every composite. The first divisor is total close cap / 100, so the first
	''' close is 100.00. For example, 5,000,000 / 100 gives a divisor of 50,000.
	''' </summary>
	Private Const BASE_PRICE As Single = 100

	''' <summary>
	''' Structure containing market cap information for a given symbol
	''' </summary>
	''' <remarks></remarks>
	Public Structure TypeMarketCap
		Implements System.IComparable

		''' <summary>
		''' Shares outstanding times price, summed per field. Volume is a plain sum of traded volume
		''' and is not weighted by shares.
		''' </summary>
		Friend dCapHigh As Double
		Friend dCapLow As Double
		Friend dCapOpen As Double
		Friend dCapClose As Double
		Friend fVolume As Single

		''' <summary>
		''' Sort and search key. Add never changes it, so callers set it themselves.
		''' </summary>
		Friend dDate As Date

		Friend Sub Reset()
			dCapHigh = 0
			dCapLow = 0
			dCapOpen = 0
			dCapClose = 0
			fVolume = 0
			dDate = Date.MinValue
		End Sub

		''' <summary>
		''' Sums the values into this instance and leaves dDate as it is.
		''' </summary>
		Friend Sub Add(ByVal tMarketCap As TypeMarketCap)
			dCapHigh = dCapHigh + tMarketCap.dCapHigh
			dCapLow = dCapLow + tMarketCap.dCapLow
			dCapOpen = dCapOpen + tMarketCap.dCapOpen
			dCapClose = dCapClose + tMarketCap.dCapClose
			fVolume = fVolume + tMarketCap.fVolume
		End Sub

		Friend Sub Add(ByVal atMarketCap() As TypeMarketCap, ByVal nNumMarketCap As Integer)
			Dim n As Integer

			For n = 0 To nNumMarketCap - 1
				Add(atMarketCap(n))
			Next n
		End Sub

		''' <summary>
		''' Besides another TypeMarketCap, this accepts a bare Date. That lets Array.BinarySearch
		''' find a date directly in an array of these. Such arrays must be sorted ascending by
		''' dDate.
		''' </summary>
		Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
			Const PROCEDURE_NAME As String = "CompareTo"

			Dim sNativeError As String = String.Empty

			Try

				If TypeOf obj Is TypeMarketCap Then
					CompareTo = modPrilaVikStorage.CompareDates(dDate, CType(obj, TypeMarketCap).dDate)
				Else
					CompareTo = modPrilaVikStorage.CompareDates(dDate, DirectCast(obj, Date))
				End If

			Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
			End Try

		End Function
	End Structure

	''' <summary>
	''' Structure to contain the change in market cap on a given date.
	''' </summary>
	''' <remarks></remarks>
	Public Structure TypeMarketCapChange
		Implements System.IComparable

		Friend dDate As Date	'The current date

		'Most of the time you will use dCapCurrent, dCapAdded and dCapRemoved
		'Indexets often have the same symbol on a given date, as the set changes it's periodic
		'(ex: If the index changes 4 symbols quarterly, there will be only 4 occurances
		'	where the set of current symbols and prior symbols are not equal.)
		Friend dCapCurrent As Double	'Sum of market cap for date for current symbols
		Friend dCapPrior As Double		'Sum of market cap for prior date for prior symbols
		Friend dCapAdded As Double		'Sum of market cap for prior date for symbols added today
		Friend dCapRemoved As Double	'Sum of market cap for prior date for symbols removed today

		''' <summary>
		''' Also clears dDate, so callers set the date after Reset and not before.
		''' </summary>
		Friend Sub Reset()
			dCapCurrent = 0
			dCapPrior = 0
			dCapAdded = 0
			dCapRemoved = 0
			dDate = Date.MinValue
		End Sub

		''' <summary>
		''' Sums every cap field and leaves dDate as it is.
		''' </summary>
		Friend Sub Add(ByVal tMarketCapChange As TypeMarketCapChange)
			dCapCurrent = dCapCurrent + tMarketCapChange.dCapCurrent
			dCapPrior = dCapPrior + tMarketCapChange.dCapPrior
			dCapAdded = dCapAdded + tMarketCapChange.dCapAdded
			dCapRemoved = dCapRemoved + tMarketCapChange.dCapRemoved
		End Sub

		Friend Sub Add(ByVal atMarketCapChange() As TypeMarketCapChange, ByVal nNumMarketCapChange As Integer)
			Dim n As Integer

			For n = 0 To nNumMarketCapChange - 1
				Add(atMarketCapChange(n))
			Next n
		End Sub

		''' <summary>
		''' Accepts either a TypeMarketCapChange or a bare Date, so Array.BinarySearch can look up a
		''' date. The array must be sorted ascending by dDate.
		''' </summary>
		Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
			Const PROCEDURE_NAME As String = "CompareTo"

			Dim sNativeError As String = String.Empty

			Try

				If TypeOf obj Is TypeMarketCapChange Then
					CompareTo = modPrilaVikStorage.CompareDates(dDate, CType(obj, TypeMarketCapChange).dDate)
				Else
					CompareTo = modPrilaVikStorage.CompareDates(dDate, DirectCast(obj, Date))
				End If

			Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
			End Try

		End Function
	End Structure

	''' <summary>
	''' Calculate group composite data.
	''' </summary>
	''' <param name="tSymbol">The symbol to contain the composite</param>
	''' <param name="nNumSymbols">The number of symbols to roll up into the composite</param>
	''' <param name="atSymbols">The array of symbols to roll up into the composite</param>
	''' <param name="adDate">The date arrays for the symbols</param>
	''' <param name="afOpen">The open arrays for the symbols</param>
	''' <param name="afHigh">The high arrays for the symbols</param>
	''' <param name="afLow">The low arrays for the symbols</param>
	''' <param name="afClose">The close arrays for the symbols</param>
	''' <param name="afVolume">The volume arrays for the symbols</param>
	''' <param name="afOpenInt">The open interst arrays for the symbols</param>
	''' <param name="anNumBars">The number of bars for the symbols</param>
	''' <param name="adSymbolSharesOut">The array of shares outstanding for the symbols for the timeframe in question</param>
	''' <param name="adDivisors">The divisors used to calculate the composite</param>
	''' <param name="atGroupBars">The composite bars</param>
	''' <returns>The total number of bars in the composite</returns>
	''' <remarks></remarks>
	Friend Function CalculateGroupComposite(ByVal tSymbol As TypeSymbol, _
											ByVal nNumSymbols As Integer, _
											ByRef atSymbols() As TypeSymbol, _
											ByRef adDate()() As Date, _
											ByRef afOpen()() As Single, _
											ByVal afHigh()() As Single, _
											ByRef afLow()() As Single, _
											ByRef afClose()() As Single, _
											ByRef afVolume()() As Single, _
											ByRef afOpenInt()() As Single, _
											ByRef anNumBars() As Integer, _
											ByRef adSymbolSharesOut() As Double, _
											ByRef adDivisors() As Double, _
											ByRef atGroupBars() As TypeBar) As Integer

		' Turns each symbol's parallel arrays into bar arrays for the bar-based overload.
		Dim atSymbolData()() As TypeBar
		Dim n As Integer

		' With no symbols, nothing is computed, the result is 0 and the output arrays are left as
		' passed.
		If nNumSymbols > 0 Then

			ReDim atSymbolData(nNumSymbols - 1)

			For n = 0 To nNumSymbols - 1
				ConvertArraysToBars(adDate(n), afOpen(n), afHigh(n), afLow(n), afClose(n), afVolume(n), afOpenInt(n), anNumBars(n), atSymbolData(n))
			Next n

			' Literal Nothing and 0 are passed to ByRef parameters, so the market cap, cap change
			' and last-day active state are thrown away for this caller.
			CalculateGroupComposite = CalculateGroupComposite(tSymbol, nNumSymbols, atSymbols, adSymbolSharesOut, atSymbolData, adDivisors, atGroupBars, Nothing, Nothing, 0, Nothing, Nothing, Nothing)

		End If

	End Function

	''' <summary>
	''' Calculate group composite data.
	''' </summary>
	''' <param name="tSymbol">The symbol to contain the composite</param>
	''' <param name="nNumSymbols">The number of symbols to roll up into the composite</param>
	''' <param name="atSymbols">The array of symbols to roll up into the composite</param>
	''' <param name="adSymbolSharesOut">The array of shares outstanding for the symbols for the timeframe in question</param>
	''' <param name="atSymbolData">The data arrays for the symbols</param>
	''' <param name="adDivisors">The divisors used to calculate the composite</param>
	''' <param name="atGroupBars">The composite bars</param>
	''' <param name="atMarketCap">The market capitalization of the composite</param>
	''' <param name="atMarketCapChange">The change in market capitalization used to calculate the composite</param>
	''' <param name="nSymbolsActive">The number of symbols rolled up in the last loop of the composite</param>
	''' <param name="colActiveSymbols">The active symbols in the last loop of the composite</param>
	''' <param name="adActiveShares">The active shares outstanding in the last loop of the composite</param>
	''' <param name="atActiveQuotes">The active symbol quotes in the last loop of the composite</param>
	''' <returns>The total number of bars in the composite</returns>
	''' <remarks>This is also called by CalculateGroupData().  NOTE:  There are similar
	''' charting sub called: QuickChartNSLoadSubGroupOperationsData </remarks>
	Friend Function CalculateGroupComposite(ByVal tSymbol As TypeSymbol, _
											ByVal nNumSymbols As Integer, _
											ByRef atSymbols() As TypeSymbol, _
											ByRef adSymbolSharesOut() As Double, _
											ByRef atSymbolData()() As TypeBar, _
											ByRef adDivisors() As Double, _
											ByRef atGroupBars() As TypeBar, _
											ByRef atMarketCap() As TypeMarketCap, _
											ByRef atMarketCapChange() As TypeMarketCapChange, _
											ByRef nSymbolsActive As Integer, _
											ByRef colActiveSymbols As Specialized.StringCollection, _
											ByRef adActiveShares() As Double, _
											ByRef atActiveQuotes() As TypeQuote) As Integer
		Const PROCEDURE_NAME As String = "CalculateGroupComposite"

		Dim dMinDate As Date, dMaxDate As Date
		Dim adPriorActiveShares() As Double
		Dim dCurrentDate As Date
		Dim atPriorActiveMarketCap() As TypeMarketCap
		Dim tCurrentQuote As TypeQuote
		Dim colPriorSymbols As Specialized.StringCollection
		Dim nCurrentBar As Integer
		Dim nPriorSymbolsActive As Integer
		Dim atActiveMarketCap() As TypeMarketCap
		Dim dCurrentDivisor As Double
		Dim atCurrentMarketCapChange As TypeMarketCapChange
		Dim nNumDays As Integer
		Dim nNumBars As Integer
		Dim nLoopSymbolsActive As Integer
		Dim nLoop As Integer, nPrior As Integer
		Dim nOverallCount As Integer

		dMinDate = Date.MaxValue
		dMaxDate = Date.MinValue

		' Callers must seed dMinDate with MaxValue and dMaxDate with MinValue. The helper only
		' widens the range.
		DetermineMinMaxDates(nNumSymbols, atSymbolData, dMinDate, dMaxDate)

		dCurrentDate = dMinDate
		' One slot per calendar day, inclusive. For example, Jan 1 to Jan 10 gives DateDiff 9,
		' which means 10 slots. At most one bar per date is stored, so this is enough. The arrays
		' are trimmed after the loop.
		If dMinDate <= dMaxDate Then
			nNumDays = CInt(DateDiff(DateInterval.Day, dMinDate, dMaxDate))
		Else
			nNumDays = -1
		End If

		ReDim Preserve atGroupBars(nNumDays), adDivisors(nNumDays), atMarketCap(nNumDays), atMarketCapChange(nNumDays)

		' These ByRef outputs end up holding only the last processed day's active state.
		nSymbolsActive = 0
		colActiveSymbols = Nothing
		adActiveShares = Nothing
		atActiveQuotes = Nothing

		Do While (dCurrentDate <= dMaxDate)

			' A fresh collection each day, because ObtainInfoFromHistory appends to it. The
			' previous day's collection stays reachable through colPriorSymbols.
			colActiveSymbols = New Specialized.StringCollection
			' Cleared each day, so a day on which CalculateComposite exits early does not reuse
			' the previous day's quote.
			tCurrentQuote = Nothing

			' Days on which no symbol is active store no bar and leave the divisor and the
			' prior-day state unchanged.
			If ObtainInfoFromHistory(dCurrentDate, _
										  nNumSymbols, _
										  atSymbols, _
										  atSymbolData, _
										  adSymbolSharesOut, _
										  atActiveQuotes, _
										  adActiveShares, _
										  colActiveSymbols, _
										  nSymbolsActive) Then

				CalculateMarketCaps(nSymbolsActive, _
									Nothing, _
									adActiveShares, _
									atActiveQuotes, _
									atActiveMarketCap)

				If nNumBars > 0 Then
					CalculateCapChange(colActiveSymbols, _
										colPriorSymbols, _
										adActiveShares, _
										adPriorActiveShares, _
										atActiveMarketCap, _
										atPriorActiveMarketCap, _
										atCurrentMarketCapChange)
				Else

					' First stored bar: only the current close cap is needed, because it seeds the
					' divisor below.
					atCurrentMarketCapChange.Reset()
					For nLoop = 0 To nSymbolsActive - 1
						atCurrentMarketCapChange.dCapCurrent = atCurrentMarketCapChange.dCapCurrent + _
															   atActiveMarketCap(nLoop).dCapClose
					Next nLoop

				End If

				' Seed the divisor when there is none yet or no prior day. Otherwise rescale it by
				' the change in membership and shares, so the index does not jump.
				If dCurrentDivisor > 0 And nPriorSymbolsActive > 0 Then
					dCurrentDivisor = CalculateDivisor( _
						atCurrentMarketCapChange.dCapPrior, _
						atCurrentMarketCapChange.dCapAdded, _
						atCurrentMarketCapChange.dCapRemoved, _
						dCurrentDivisor)
				Else
					dCurrentDivisor = CalculateDivisor( _
						atCurrentMarketCapChange.dCapCurrent, _
						BASE_PRICE)
				End If

				' Builds the day's quote as summed cap / divisor.
				CalculateComposite(tSymbol, _
								   nSymbolsActive, _
								   dCurrentDivisor, _
								   atActiveMarketCap, _
								   atActiveQuotes, _
								   tCurrentQuote)

				' Stores at most one bar per date.
				If nNumBars = 0 OrElse dCurrentDate <> atGroupBars(nNumBars - 1).dDate Then

					atGroupBars(nNumBars).dDate = dCurrentDate
					atGroupBars(nNumBars).tQuote = tCurrentQuote
					adDivisors(nNumBars) = dCurrentDivisor
					atMarketCapChange(nNumBars) = atCurrentMarketCapChange
					atMarketCapChange(nNumBars).dDate = dCurrentDate
					atMarketCap(nNumBars).dDate = dCurrentDate
					' The day's group cap is the sum of the active members' caps.
					atMarketCap(nNumBars).Add(atActiveMarketCap, nSymbolsActive)

					' The prior state moves forward only when a bar is stored, so the next day's
					' change is measured against the last stored day. These references stay valid
					' because the next day's helpers allocate new arrays.
					colPriorSymbols = colActiveSymbols
					atPriorActiveMarketCap = atActiveMarketCap
					adPriorActiveShares = adActiveShares
					nPriorSymbolsActive = nSymbolsActive

					nNumBars = nNumBars + 1

				End If

			End If

			dCurrentDate = dCurrentDate.AddDays(1.0#)

		Loop

		' Trims to the bars actually produced. With no bars, ReDim to -1 leaves zero-length
		' arrays.
		ReDim Preserve atGroupBars(nNumBars - 1), adDivisors(nNumBars - 1), atMarketCap(nNumBars - 1), atMarketCapChange(nNumBars - 1)

		CalculateGroupComposite = nNumBars

	End Function

	''' <summary>
	''' Calculate group composite data.
	''' </summary>
	''' <param name="tSymbol">The symbol to contain the composite</param>
	''' <param name="nNumSymbols">The number of symbols to roll up into the composite</param>
	''' <param name="aatMarketCap">The market cap data for the symbols.</param>
	''' <param name="aatMarketCapChange">The change in market cap for the symbols.</param>
	''' <param name="adDivisors">The divisors used to calculate the composite</param>
	''' <param name="atGroupBars">The composite bars</param>
	''' <param name="atMarketCap">The market capitalization of the composite</param>
	''' <param name="atMarketCapChange">The change in market capitalization used to calculate the composite</param>
	''' <returns>The total number of bars in the composite</returns>
	''' <remarks></remarks>
	Friend Function CalculateGroupCompositeFromMarketCap(ByVal tSymbol As TypeSymbol, _
														 ByVal nNumSymbols As Integer, _
														 ByVal aatMarketCap()() As TypeMarketCap, _
												ByVal aatMarketCapChange()() As TypeMarketCapChange, _
												ByRef adDivisors() As Double, _
												ByRef atGroupBars() As TypeBar, _
												ByRef atMarketCap() As TypeMarketCap, _
												ByRef atMarketCapChange() As TypeMarketCapChange) As Integer
		Const PROCEDURE_NAME As String = "CalculateGroupComposite"

		Dim dMinDate As Date, dMaxDate As Date
		Dim adPriorActiveShares() As Double
		Dim dCurrentDate As Date
		Dim atPriorActiveMarketCap() As TypeMarketCap
		Dim tCurrentQuote As TypeQuote
		Dim colPriorSymbols As Specialized.StringCollection
		Dim nCurrentBar As Integer
		Dim nPriorSymbolsActive As Integer
		Dim atActiveMarketCap As TypeMarketCap
		Dim dCurrentDivisor As Double
		Dim atCurrentMarketCapChange As TypeMarketCapChange
		Dim nNumDays As Integer
		Dim nNumBars As Integer
		Dim nOverallCount As Integer

		dMinDate = Date.MaxValue
		dMaxDate = Date.MinValue

		' Same date-range rule as the bar-based overload, applied to the per-symbol cap arrays.
		DetermineMinMaxDates(nNumSymbols, aatMarketCap, dMinDate, dMaxDate)

		dCurrentDate = dMinDate
		nNumDays = CInt(DateDiff(DateInterval.Day, dMinDate, dMaxDate))

		' No Preserve here, so anything the caller passed in these arrays is discarded.
		ReDim atGroupBars(nNumDays), adDivisors(nNumDays), atMarketCap(nNumDays), atMarketCapChange(nNumDays)

		Do While (dCurrentDate <= dMaxDate)

			tCurrentQuote = Nothing

			' The inputs are per-symbol caps and cap changes that are already summed. Only exact
			' date matches count, with no carry-forward.
			If ObtainInfoFromMarketCapHistory(dCurrentDate, _
										  nNumSymbols, _
										  Nothing, _
										  aatMarketCap, _
												aatMarketCapChange, _
												atActiveMarketCap, _
												atCurrentMarketCapChange) Then

				' dCurrentDivisor starts at 0, so the first active day seeds it at total cap /
				' 100. A 0 result from CalculateDivisor causes a reseed on the next active day.
				dCurrentDivisor = CalculateDivisor( _
					atCurrentMarketCapChange, _
					dCurrentDivisor)

				CalculateComposite(tSymbol, _
								   atActiveMarketCap, _
								   dCurrentDivisor, _
								   tCurrentQuote)

				If nNumBars = 0 OrElse dCurrentDate <> atGroupBars(nNumBars - 1).dDate Then

					atGroupBars(nNumBars).dDate = dCurrentDate
					atGroupBars(nNumBars).tQuote = tCurrentQuote
					adDivisors(nNumBars) = dCurrentDivisor
					' The total cap for the date is already summed, so it is stored as is.
					atMarketCap(nNumBars) = atActiveMarketCap
					atMarketCapChange(nNumBars) = atCurrentMarketCapChange

					nOverallCount = nCurrentBar
					nNumBars = nNumBars + 1

				End If

			End If

			dCurrentDate = dCurrentDate.AddDays(1.0#)

		Loop

		ReDim Preserve atGroupBars(nNumBars - 1), adDivisors(nNumBars - 1), atMarketCap(nNumBars - 1), atMarketCapChange(nNumBars - 1)

		CalculateGroupCompositeFromMarketCap = nNumBars

	End Function

	''' <summary>
	''' Calculate the divisor used in the market cap calculations.
	''' </summary>
	''' <param name="tCapChange">The change in capitalization</param>
	''' <param name="dCurrentDivisor">The current divisor</param>
	''' <returns>Either the multiple of the current * percent change in market cap, or the initial start</returns>
	''' <remarks>If the current divisor is 0 or less, then the return value is set to CalculateDivisor(dMarketCap, BASE_PRICE)</remarks>
	Friend Function CalculateDivisor(ByVal tCapChange As TypeMarketCapChange, _
									 ByVal dCurrentDivisor As Double) As Double
		' A positive divisor is rescaled by the day's change. Zero or less starts the index over
		' at BASE_PRICE.
		If dCurrentDivisor > 0 Then
			CalculateDivisor = CalculateDivisor(tCapChange.dCapPrior, tCapChange.dCapAdded, tCapChange.dCapRemoved, dCurrentDivisor)
		Else
			CalculateDivisor = CalculateDivisor(tCapChange.dCapCurrent, BASE_PRICE)
		End If
	End Function

	''' <summary>
	''' Calculate the composite data.
	''' </summary>
	''' <param name="tSymbol">The symbol which will hold the composite.</param>
	''' <param name="nNumSymbols">The number of active symbols.</param>
	''' <param name="dDivisor">The current divisor.</param>
	''' <param name="atActiveCap">The array of active market capitalization for the symbols.</param>
	''' <param name="atActiveQuotes">The array of active quotes for the symbols.</param>
	''' <param name="tQuote">The available array to hold the composite quote.</param>
	''' <remarks></remarks>

	Friend Sub CalculateComposite(ByVal tSymbol As TypeSymbol, _
								  ByVal nNumSymbols As Integer, _
								  ByVal dDivisor As Double, _
								  ByRef atActiveCap() As TypeMarketCap, _
								  ByRef atActiveQuotes() As TypeQuote, _
								  ByRef tQuote As TypeQuote)

		Dim i As Integer
		Dim dCapOpen As Double, dCapHigh As Double, dCapLow As Double, dCapClose As Double
		Dim fVolume As Single

		' With no usable divisor, tQuote is left untouched, which also avoids dividing by zero.
		If dDivisor <= 0 Then Exit Sub

		' Index i refers to the compacted active order, so both arrays must hold at least
		' nNumSymbols entries in the same order.
		For i = 0 To nNumSymbols - 1
			dCapOpen = dCapOpen + atActiveCap(i).dCapOpen
			dCapHigh = dCapHigh + atActiveCap(i).dCapHigh
			dCapLow = dCapLow + atActiveCap(i).dCapLow
			dCapClose = dCapClose + atActiveCap(i).dCapClose

			fVolume = fVolume + atActiveQuotes(i).fVolume
		Next i

		' Index level = summed cap / divisor. For example, 5,100,000 / 50,000 = 102.00.
		tQuote.fOpen = CSng(dCapOpen / dDivisor)
		tQuote.fHigh = CSng(dCapHigh / dDivisor)
		tQuote.fLow = CSng(dCapLow / dDivisor)
		tQuote.fClose = CSng(dCapClose / dDivisor)
		tQuote.fVolume = fVolume

		' Rounded to 2 decimals, for example 101.23456 becomes 101.23. Math.Round rounds an exact
		' midpoint to even.
		tQuote.fOpen = CSng(System.Math.Round(tQuote.fOpen, 2))
		tQuote.fHigh = CSng(System.Math.Round(tQuote.fHigh, 2))
		tQuote.fLow = CSng(System.Math.Round(tQuote.fLow, 2))
		tQuote.fClose = CSng(System.Math.Round(tQuote.fClose, 2))

	End Sub

	''' <summary>
	''' Calculate the composite data.
	''' </summary>
	''' <param name="tSymbol">The symbol which will hold the composite.</param>
	''' <param name="tMarketCap">The market capitalization for a given date.</param>
	''' <param name="dDivisor">The current divisor.</param>
	''' <param name="tQuote">The available array to hold the composite quote.</param>
	''' <remarks></remarks>
	Friend Sub CalculateComposite(ByVal tSymbol As TypeSymbol, _
								  ByVal tMarketCap As TypeMarketCap, _
								  ByVal dDivisor As Double, _
								  ByRef tQuote As TypeQuote)

		' Same rules as the array overload, but the cap arrives already summed.
		If dDivisor <= 0 Then Exit Sub

		tQuote.fOpen = CSng(tMarketCap.dCapOpen / dDivisor)
		tQuote.fHigh = CSng(tMarketCap.dCapHigh / dDivisor)
		tQuote.fLow = CSng(tMarketCap.dCapLow / dDivisor)
		tQuote.fClose = CSng(tMarketCap.dCapClose / dDivisor)
		tQuote.fVolume = tMarketCap.fVolume

		tQuote.fOpen = CSng(System.Math.Round(tQuote.fOpen, 2))
		tQuote.fHigh = CSng(System.Math.Round(tQuote.fHigh, 2))
		tQuote.fLow = CSng(System.Math.Round(tQuote.fLow, 2))
		tQuote.fClose = CSng(System.Math.Round(tQuote.fClose, 2))

	End Sub

	''' <summary>
	''' Calculate the market capitalizeions for the passed in active symbols and shares.
	''' </summary>
	''' <param name="nNumSymbols">The number of symbols.</param>
	''' <param name="atSymbols">The array of symbols.</param>
	''' <param name="adSharesOut">The array of shares outstanding.</param>
	''' <param name="atQuotes">The array of quotes.</param>
	''' <param name="atMarketCap">The array of market capitalizations.</param>
	''' <remarks></remarks>
	Friend Sub CalculateMarketCaps(ByVal nNumSymbols As Integer, _
								   ByVal atSymbols() As TypeSymbol, _
								   ByRef adSharesOut() As Double, _
								   ByRef atQuotes() As TypeQuote, _
								   ByRef atMarketCap() As TypeMarketCap)

		Dim i As Integer

		' Allocates a new array on every call. A reference the caller kept to the previous array
		' therefore still holds the previous day's caps. With zero symbols the result is empty.
		ReDim atMarketCap(nNumSymbols - 1)

		For i = 0 To nNumSymbols - 1
			' Cap = shares outstanding × price. For example, 1,000,000 shares × 25.50 gives
			' 25,500,000.
			atMarketCap(i).dCapOpen = adSharesOut(i) * atQuotes(i).fOpen
			atMarketCap(i).dCapHigh = adSharesOut(i) * atQuotes(i).fHigh
			atMarketCap(i).dCapLow = adSharesOut(i) * atQuotes(i).fLow
			atMarketCap(i).dCapClose = adSharesOut(i) * atQuotes(i).fClose
			atMarketCap(i).fVolume = atQuotes(i).fVolume
		Next i

	End Sub

	''' <summary>
	''' Calculate the change in the capitalization for the group
	''' </summary>
	''' <param name="asActiveSymbols">The current symbols</param>
	''' <param name="asPriorSymbols">The prior symbols</param>
	''' <param name="adActiveShares">The current shares outstanding</param>
	''' <param name="adPriorShares">The prior shares outstanding</param>
	''' <param name="atActiveCap">The current market caps</param>
	''' <param name="atPriorCap">The prior market caps</param>
	''' <param name="tCapChange">The calculated change in cap</param>
	''' <remarks></remarks>
	Friend Sub CalculateCapChange(ByRef asActiveSymbols() As String, _
								ByRef asPriorSymbols() As String, _
								ByRef adActiveShares() As Double, _
								ByRef adPriorShares() As Double, _
								ByRef atActiveCap() As TypeMarketCap, _
								ByRef atPriorCap() As TypeMarketCap, _
								ByRef tCapChange As TypeMarketCapChange)
		' Both arrays must be non-null, because AddRange does not accept Nothing.
		Dim colActiveSymbols As New Specialized.StringCollection
		Dim colPriorSymbols As New Specialized.StringCollection

		colActiveSymbols.AddRange(asActiveSymbols)
		colPriorSymbols.AddRange(asPriorSymbols)

		CalculateCapChange(colActiveSymbols, _
								 colPriorSymbols, _
								 adActiveShares, _
								 adPriorShares, _
								 atActiveCap, _
								 atPriorCap, _
								 tCapChange)
	End Sub

	''' <summary>
	''' Calculate the change in the capitalization for the group.
	''' </summary>
	''' <param name="colActiveSymbols">The collection of active symbols symbols.</param>
	''' <param name="colPriorSymbols">The collection of prior symbols.</param>
	''' <param name="adActiveShares">The current symbols' shares outstanding.</param>
	''' <param name="adPriorShares">The prior symbols' shares outstanding.</param>
	''' <param name="atActiveCap">The current symbols' market caps.</param>
	''' <param name="atPriorCap">The prior symbols' market caps.</param>
	''' <param name="tCapChange">The calculated change in capitalization.</param>
	''' <remarks></remarks>
	Friend Sub CalculateCapChange(ByVal colActiveSymbols As Specialized.StringCollection, _
							 ByVal colPriorSymbols As Specialized.StringCollection, _
							 ByRef adActiveShares() As Double, _
							 ByRef adPriorShares() As Double, _
							 ByRef atActiveCap() As TypeMarketCap, _
							 ByRef atPriorCap() As TypeMarketCap, _
							 ByRef tCapChange As TypeMarketCapChange)

		Dim i As Integer
		Dim dDelta As Double
		Dim nPriorIndex As Integer

		' Reset also clears dDate, so the caller sets the date afterwards.
		tCapChange.Reset()

		' Index i matches adActiveShares and atActiveCap, which are in the compacted active order.
		For i = 0 To colActiveSymbols.Count - 1

			'Sum of market cap for date for current symbols
			tCapChange.dCapCurrent = tCapChange.dCapCurrent + atActiveCap(i).dCapClose

			If Not colPriorSymbols Is Nothing Then

				' A newly added symbol counts its full cap at today's close as added.
				If Not colPriorSymbols.Contains(colActiveSymbols(i)) Then 'adds a new stock
					'Sum of market cap for prior date for symbols added today
					tCapChange.dCapAdded = tCapChange.dCapAdded + atActiveCap(i).dCapClose
				Else
					'Calculate the change in cap due to shares adding or removing
					nPriorIndex = colPriorSymbols.IndexOf(colActiveSymbols(i))
					' Only symbols whose share count changed add to the change. For example, 1,000
					' shares at 50 (50,000) going to 1,200 shares at 50 (60,000) adds 10,000.
					If adActiveShares(i) <> adPriorShares(nPriorIndex) Then
						dDelta = (adActiveShares(i) - adPriorShares(nPriorIndex)) * _
								   (atPriorCap(nPriorIndex).dCapClose / adPriorShares(nPriorIndex))
						' A negative delta is stored in dCapRemoved as a positive amount. For
						' example, a delta of -5,000 adds 5,000 to dCapRemoved.
						If dDelta > 0 Then
							tCapChange.dCapAdded = tCapChange.dCapAdded + dDelta
						Else
							tCapChange.dCapRemoved = tCapChange.dCapRemoved - dDelta
						End If
					End If
				End If

			End If

		Next i

		'Sum of market cap for prior date for prior symbols
		If Not colPriorSymbols Is Nothing Then
			' Index i matches atPriorCap, which is in the prior day's compacted order.
			For i = 0 To colPriorSymbols.Count - 1

				tCapChange.dCapPrior = tCapChange.dCapPrior + atPriorCap(i).dCapClose

				' A dropped symbol counts its cap at the prior close as removed.
				If Not colActiveSymbols.Contains(colPriorSymbols(i)) Then 'removes a stock
					'Sum of market cap for prior date for symbols removed today
					tCapChange.dCapRemoved = tCapChange.dCapRemoved + atPriorCap(i).dCapClose
				End If

			Next i
		Else
			' With no prior set, prior equals current and added and removed stay 0. The rescale
			' factor is then 1 and the divisor is unchanged.
			tCapChange.dCapPrior = tCapChange.dCapCurrent
		End If

	End Sub

#Region " Code imported from Windows NSCorr.dll interface "

	''' <summary>
	''' This routine is exported from the Native NSCorr.dll 16-bit Windows DLL.  It is
	''' available for use if you need to work with the routine.
	'''
	''' Calculate the correlation between arrayY and arrayX.  This is slightly different
	''' from the regular correlation in that the last several terms are weighted 
	''' with an EMA.
	''' </summary>
	''' <param name="afDataX">The X array (e.g. parent)</param>
	''' <param name="afDataY">The Y array (e.g child)</param>
	''' <param name="nCorrPeriods">The number of bars to include in the corr</param>
	''' <param name="nEMAPeriods">The number of bars back to start EMA</param>
    ''' <param name="nSecantPeriods">The number of bars back on which to run the Secant method</param>
	''' <returns>The group correlation</returns>
    ''' <remarks>Should not generate an error, will return zero if errors.</remarks>
    Public Function Correlation(ByVal afDataX() As Single, _
                                 ByVal afDataY() As Single, _
                                 ByVal nCorrPeriods As Integer, _
                                 ByVal nEMAPeriods As Integer, _
                                 ByVal nSecantPeriods As Integer) As Single
        Const PROCEDURE_NAME As String = "Correlation"

        Dim sNativeError As String = String.Empty

        Try

            'You can't do it for now, sorry.

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

    End Function

	''' <summary>
	''' This routine is exported from the Native NSCorr.dll 16-bit Windows DLL.  It is
	''' available for use if you need to work with the routine
	'''
	''' Calculate the correlation between arrayY and arrayX.  This is slightly different
	''' from the regular correlation in that the last several terms are weighted 
	''' with an EMA.
	''' </summary>
	''' <param name="afDataX">The X array (e.g. parent)</param>
	''' <param name="afDataY">The Y array (e.g child)</param>
	''' <param name="nCorrPeriods">The number of bars to include in the corr</param>
	''' <returns>The groupBeta</returns>
	''' <remarks>Should not generate an error, will return zero if errors.</remarks>
	Public Function GroupBeta(ByVal afDataX() As Single, _
							 ByVal afDataY() As Single, _
							 ByVal nCorrPeriods As Integer) As Single
		Const PROCEDURE_NAME As String = "GroupBeta"

		Dim sNativeError As String = String.Empty

		Try

			'You can't do it for now, sorry.

		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
		End Try

	End Function

	''' <summary>
	''' Calculate the relative strength between afChildData and afParentArray.
	''' </summary>
	''' <param name="afChildData">The child array</param>
	''' <param name="afParentData">The parent array</param>
	''' <param name="nPeriods">The number of bars to use for the Relative Strength calculation</param>
	''' <returns>The groupRelativeStrength</returns>
	''' <remarks>
	''' This routine is exported from the Native NSCorr.dll 16-bit Windows DLL.  It is
	''' available for use if you need to work with the routine.
	''' Should not generate an error, will return zero if errors.
	''' </remarks>
	Public Function GroupRelativeStrength(ByVal afChildData() As Single, _
						ByVal afParentData() As Single, _
						ByVal nPeriods As Integer) As Single
		Const PROCEDURE_NAME As String = "Correlation"

		Dim sNativeError As String = String.Empty

		Try

			'You can't do it for now, sorry.

		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
		End Try

	End Function

	''' <summary>
	''' Calculate the % return.  This code is ported for windows nscorr.dll.
	''' </summary>
	''' <param name="afData">The array of data to use for calculating the percent return.</param>
	''' <param name="nBarsBack">The bars back from the end of the array.</param>
	''' <param name="nSecant">The number of bars back to secantly calculate. </param>
	''' <param name="afValues">The array to set the percent return to.</param>
	''' <returns>True if successful.</returns>
	''' <remarks></remarks>
	Private Function PercentReturn(ByVal afData() As Single, _
								  ByVal nBarsBack As Integer, _
								  ByVal nSecant As Integer, _
								  ByVal afValues() As Single) As Boolean

		Dim i As Integer, j As Integer
		For j = 0 To nBarsBack - 1

			i = afData.Length - 1 - j

			afValues(j) = afData(i) - afData(i - nSecant)
			If afData(i - nSecant) = 0 Then
				afValues(j) = 0
			Else
				afValues(j) = afValues(j) / afData(i - nSecant)
			End If

		Next j

		PercentReturn = True

	End Function
#End Region

	''' <summary>
	''' Get the closing prices for the bars provided.
	''' </summary>
	''' <param name="atChildBars">The child bars</param>
	''' <param name="atParentBars">The parent bars</param>
	''' <param name="afChildData">The child closing data</param>
	''' <param name="afParentData">The parent closing data</param>
	''' <returns>True if successful, false if not.</returns>
	''' <remarks></remarks>
	Public Function GetClose(ByVal atChildBars() As TypeBar, _
							 ByVal atParentBars() As TypeBar, _
							 ByRef afChildData() As Single, _
							 ByRef afParentData() As Single) As Boolean
		Const PROCEDURE_NAME As String = "GetClose"

		Dim sNativeError As String = String.Empty

		Try

			Dim dThisDate As Date
			Dim i As Integer, nBar As Integer, nNumBars As Integer

			' Sized one larger than the longer input. This is trimmed once the matched count is
			' known.
			ReDim afChildData(Math.Max(atChildBars.Length, atParentBars.Length))
			ReDim afParentData(Math.Max(atChildBars.Length, atParentBars.Length))

			For i = 0 To atChildBars.Length - 1
				dThisDate = atChildBars(i).dDate
				' atParentBars must be sorted ascending by date for the binary search.
				nBar = Array.BinarySearch(atParentBars, dThisDate)
				If nBar < 0 Then
					' With no exact date, Not gives the insertion index and minus one picks the
					' latest parent bar before the child's date. For example, parent dates 1, 2, 5
					' searched for 3 give index 1 (date 2). A child date earlier than every parent
					' bar gives -1 and is skipped.
					nBar = (Not nBar) - 1
				End If
				If nBar >= 0 Then
					afChildData(nNumBars) = atChildBars(i).tQuote.fClose
					afParentData(nNumBars) = atParentBars(nBar).tQuote.fClose
					nNumBars = nNumBars + 1
				End If
			Next i

			' No overlapping dates means the result is False, and the outputs are left at their
			' oversized zero-filled length.
			If nNumBars = 0 Then
				GetClose = False
				Exit Function
			End If

			ReDim Preserve afChildData(nNumBars - 1)
			ReDim Preserve afParentData(nNumBars - 1)

			GetClose = True

		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
		End Try
	End Function

	''' <summary>
	''' Determine the minimum and the maximum dates avaialable in the symbol data
	''' </summary>
	''' <param name="nNumSymbols">The number of symbols</param>
	''' <param name="atSymbolData">The symbol data</param>
	''' <param name="dMinDate">The minimum date for the available data</param>
	''' <param name="dMaxDate">The maximimum  date for the available data</param>
	''' <remarks></remarks>
	Private Sub DetermineMinMaxDates(ByVal nNumSymbols As Integer, _
									 ByVal atSymbolData()() As TypeBar, _
									 ByRef dMinDate As Date, _
									 ByRef dMaxDate As Date)
		Dim nLoop As Integer
		Dim dFirstDate As Date, dLastDate As Date
		Dim nNumBars As Integer

		dFirstDate = Date.MaxValue
		dLastDate = Date.MinValue

		'Determine the minimum and maximum date for all active symbols
		For nLoop = 0 To nNumSymbols - 1

			If Not atSymbolData(nLoop) Is Nothing AndAlso _
					atSymbolData(nLoop).Length > 0 Then
				nNumBars = atSymbolData(nLoop).Length
				dFirstDate = atSymbolData(nLoop)(0).dDate
				dLastDate = atSymbolData(nLoop)(nNumBars - 1).dDate

				If nNumBars > 0 Then
					If dFirstDate < dMinDate Then dMinDate = dFirstDate
					If dLastDate > dMaxDate Then dMaxDate = dLastDate
				End If
			End If

		Next nLoop
	End Sub

	''' <summary>
	''' Determine the minimum and the maximum dates avaialable in the symbol data
	''' </summary>
	''' <param name="nNumSymbols">The number of symbols</param>
	''' <param name="atMarketCapData">The market capitalization data</param>
	''' <param name="dMinDate">The minimum date for the available data</param>
	''' <param name="dMaxDate">The maximimum  date for the available data</param>
	''' <remarks></remarks>
	Private Sub DetermineMinMaxDates(ByVal nNumSymbols As Integer, _
									 ByVal atMarketCapData()() As TypeMarketCap, _
									 ByRef dMinDate As Date, _
									 ByRef dMaxDate As Date)
		Dim nLoop As Integer
		Dim dFirstDate As Date, dLastDate As Date
		Dim nNumBars As Integer

		dFirstDate = Date.MaxValue
		dLastDate = Date.MinValue

		'Determine the minimum and maximum date for all active symbols
		For nLoop = 0 To nNumSymbols - 1

			If Not atMarketCapData(nLoop) Is Nothing AndAlso _
					atMarketCapData(nLoop).Length > 0 Then
				nNumBars = atMarketCapData(nLoop).Length
				dFirstDate = atMarketCapData(nLoop)(0).dDate
				dLastDate = atMarketCapData(nLoop)(nNumBars - 1).dDate

				If nNumBars > 0 Then
					If dFirstDate < dMinDate Then dMinDate = dFirstDate
					If dLastDate > dMaxDate Then dMaxDate = dLastDate
				End If
			End If

		Next nLoop
	End Sub

	''' <summary>
	''' Calculate the divisor used to roll-up the symbols into one composite symbol.
	''' </summary>
	''' <param name="dMarketCap">The market capitalization, the basis for the divisor.</param>
	''' <param name="fInitialStart">The divisor for the first date.</param>
	''' <returns>The divisor</returns>
	''' <remarks></remarks>
	Private Function CalculateDivisor(ByVal dMarketCap As Double, _
									 ByVal fInitialStart As Single) As Double
		' Returns 0 when the starting level is not positive. Callers treat a divisor of 0 or less
		' as unusable.
		If fInitialStart > 0 Then
			CalculateDivisor = dMarketCap / fInitialStart
		End If
	End Function

	''' <summary>
	''' Calculate the divisor used to roll-up the symbols into one composite symbol.
	''' </summary>
	''' <param name="dPriorCap">The market capitalization as of the prior close.</param>
	''' <param name="dSumCapAdded">The market capitalization added at this close.</param>
	''' <param name="dSumCapRemoved">The market capitalization removed at this close.</param>
	''' <param name="dCurrentDivisor">The current divisor.</param>
	''' <returns>The divisor</returns>
	''' <remarks></remarks>
	Private Function CalculateDivisor(ByVal dPriorCap As Double, _
									 ByVal dSumCapAdded As Double, _
									 ByVal dSumCapRemoved As Double, _
									 ByVal dCurrentDivisor As Double) As Double
		' New divisor = old × (prior + added − removed) / prior. For example, prior 1,000,000 with
		' divisor 10,000 (index 100), plus a 200,000 member, gives 10,000 × 1.2 = 12,000, and
		' 1,200,000 / 12,000 stays 100. A prior cap of 0 or less returns 0.
		If dPriorCap > 0 Then
			CalculateDivisor = dCurrentDivisor * ((dPriorCap + dSumCapAdded - dSumCapRemoved) / dPriorCap)
		End If
	End Function


	''' <summary>
	''' Obtain the active symbols, data and share information for the current date.
	''' </summary>
	''' <param name="dBarDate">The date to use for the active data.</param>
	''' <param name="nNumSymbols">The number of symbols in the group.</param>
	''' <param name="atSymbols">The array of symbols to process.</param>
	''' <param name="atSymbolData">The symbols data for the symbols.</param>
	''' <param name="adSymbolSharesOut">The shares for the symbols</param>
	''' <param name="atQuotes">The quotes currently active.</param>
	''' <param name="adSharesOut">The shares outstanding currently active.</param>
	''' <param name="colCurrentSymbols">The names of the symbols</param>
	''' <param name="nSymbolsActive">The number of symbols currently active</param>
	''' <returns>True if there was any active data.</returns>
	''' <remarks></remarks>
	Private Function ObtainInfoFromHistory(ByVal dBarDate As Date, _
								ByVal nNumSymbols As Integer, _
								ByRef atSymbols() As TypeSymbol, _
								ByRef atSymbolData()() As TypeBar, _
								ByRef adSymbolSharesOut() As Double, _
								ByRef atQuotes() As TypeQuote, _
								ByRef adSharesOut() As Double, _
								ByRef colCurrentSymbols As Specialized.StringCollection, _
								ByRef nSymbolsActive As Integer) As Boolean
		Dim n As Integer, nBarIndex As Integer

		' New arrays every day, so the references kept for the prior day are not overwritten.
		ReDim atQuotes(nNumSymbols - 1)
		ReDim adSharesOut(nNumSymbols - 1)

		nSymbolsActive = 0
		For n = 0 To nNumSymbols - 1

			' A symbol is active only with a usable bar and a positive share count. Active symbols
			' are packed at the front, so output index n is not the symbol index.
			If AddBarIndex(dBarDate, n, _
									  atSymbolData, _
									  nBarIndex) AndAlso _
					  (adSymbolSharesOut(n) > 0) Then

				atQuotes(nSymbolsActive) = atSymbolData(n)(nBarIndex).tQuote
				adSharesOut(nSymbolsActive) = adSymbolSharesOut(n)
				' colCurrentSymbols must already exist. Names are appended in the same order as
				' atQuotes and adSharesOut.
				colCurrentSymbols.Add(atSymbols(n).sSymbol)

				nSymbolsActive = nSymbolsActive + 1

			End If

		Next n

		' Trims to the active count. With none active, the arrays become empty and the result is
		' False.
		ReDim Preserve atQuotes(nSymbolsActive - 1), adSharesOut(nSymbolsActive - 1)
		Return CBool(nSymbolsActive > 0)

	End Function

	''' <summary>
	''' Obtain the activ symbol data from the market cap information.
	''' </summary>
	''' <param name="dBarDate">The date to consider.</param>
	''' <param name="nNumSymbols">The number of symbols.</param>
	''' <param name="atSymbols">The symbols to check.</param>
	''' <param name="aatCapData">The market cap data</param>
	''' <param name="aatCapChange">The change in the market cap</param>
	''' <param name="tCapTotal">The active total capitalization</param>
	''' <param name="tCapChangeTotal">The active total change in capitalization</param>
	''' <returns>True if there was any active data.</returns>
	''' <remarks></remarks>
	Private Function ObtainInfoFromMarketCapHistory(ByVal dBarDate As Date, _
							   ByVal nNumSymbols As Integer, _
							   ByVal atSymbols() As TypeSymbol, _
								   ByVal aatCapData()() As TypeMarketCap, _
								   ByVal aatCapChange()() As TypeMarketCapChange, _
								   ByRef tCapTotal As TypeMarketCap, _
								   ByRef tCapChangeTotal As TypeMarketCapChange) As Boolean
		Dim n As Integer, nBarIndex As Integer
		Dim nSymbolsActive As Integer

		' The totals are cleared and dated here, so they sum only this date's entries.
		tCapTotal.Reset()
		tCapTotal.dDate = dBarDate

		tCapChangeTotal.Reset()
		tCapChangeTotal.dDate = dBarDate

		For n = 0 To nNumSymbols - 1

			' The arrays must be sorted by date. The search relies on CompareTo accepting a Date.
			If aatCapData(n) Is Nothing Then
				nBarIndex = -1
			Else
				nBarIndex = Array.BinarySearch(aatCapData(n), dBarDate)
			End If

			If nBarIndex >= 0 Then
				tCapTotal.Add(aatCapData(n)(nBarIndex))

				' A cap change is summed only for symbols that have a cap on this date. A missing
				' change entry adds nothing.
				nBarIndex = Array.BinarySearch(aatCapChange(n), dBarDate)

				If nBarIndex >= 0 Then
					tCapChangeTotal.Add(aatCapChange(n)(nBarIndex))
				End If

				nSymbolsActive = nSymbolsActive + 1
			End If

		Next n

		Return CBool(nSymbolsActive > 0)

	End Function

	''' <summary>
	''' Obtain the active in a symbol's data for the date.
	''' </summary>
	''' <param name="dBarDate">The date to consider.</param>
	''' <param name="nSymbol">The symbol's number.</param>
	''' <param name="atSymbolData">The array of the symbol's bar data.</param>
	''' <param name="nBarIndex">The bar index.</param>
	''' <returns>True if added.</returns>
	''' <remarks></remarks>
	Private Function AddBarIndex(ByVal dBarDate As Date, _
									   ByVal nSymbol As Integer, _
									   ByRef atSymbolData()() As TypeBar, _
									   ByRef nBarIndex As Integer) As Boolean

		' A symbol with no data is never active.
		If atSymbolData Is Nothing OrElse _
			atSymbolData(nSymbol) Is Nothing OrElse _
			atSymbolData(nSymbol).Length <= 0 Then
			Return False
		End If

		' An exact date match is used only if its quote is valid.
		nBarIndex = Array.BinarySearch(atSymbolData(nSymbol), dBarDate)

		If nBarIndex >= 0 Then
			If IsValidQuote(atSymbolData(nSymbol)(nBarIndex).tQuote) Then
				Return True
			End If
		End If

		' Carry-forward happens only while the symbol still has later data. Non-trading days
		' inside its range repeat its last valid quote, and it drops out after its last bar. For
		' example, with bars on Mon and Wed, Tue uses Mon, and a date past Wed returns False.
		If atSymbolData(nSymbol)(atSymbolData(nSymbol).Length - 1).dDate > dBarDate Then
			For n As Integer = atSymbolData(nSymbol).Length - 1 To 0 Step -1
				If atSymbolData(nSymbol)(n).dDate < dBarDate AndAlso _
					IsValidQuote(atSymbolData(nSymbol)(n).tQuote) Then
					nBarIndex = n
					Return True
				End If
			Next
		End If

		Return False

	End Function

	''' <summary>
	''' Check to see if a quote was valid.  Does not check volume and open interest.
	''' </summary>
	''' <param name="tQuote">The quote to check against.</param>
	''' <returns>True if quote is valid.</returns>
	''' <remarks></remarks>
	Private Function IsValidQuote(ByVal tQuote As TypeQuote) As Boolean
		' A bar with any price of zero or less counts as missing.
		Return (tQuote.fOpen > 0) And (tQuote.fHigh > 0) And (tQuote.fLow > 0) And (tQuote.fClose > 0)
	End Function

End Module
