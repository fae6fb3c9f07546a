' Models a market's weekly trading calendar and uses it to map dates onto bars. It holds intraday
' sessions, daily sessions grouped from them, and holiday ranges, and can count bars between two
' dates. Sessions arrive through AddSession, SetSessions or the indexers. ProcessSessions then
' groups them by weekday, converts every stored time through ConvertToTimeZone, and replaces each
' session time with the offset GetDateZero returns. MakeTradeDate and MakeNextTradeDate add those
' offsets to the base date GetDateZero gives for the input. They build monthly, quarterly and
' yearly answers by recursing through the daily case, and NumTradeBarsBetween walks MakeTradeDate
' backwards. mnCalculatedTimeZone records the zone the stored times are in, so converting twice to
' the same zone does nothing.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTExchangeMgr110.modTradePeriodUtils

''' <summary>
''' MakeTradeDate, MakeNextTradeDate and GetTradeSessionNumberInternal index the session arrays from
''' element 0, so they need at least one session of the kind the periodicity selects.
''' </summary>
Friend Class CTradePeriod
	Private msSymbol As String
	Private msCountry As String
	Private msExchange As String
	Private moTimeZone As CTimeZone
	''' <summary>
	''' Zone the stored session, daily-session and holiday times are currently expressed in;
	''' ConvertToTimeZone converts from it and then overwrites it, and the constructor starts it at
	''' enuTZInvalid.
	''' </summary>
	Private mnCalculatedTimeZone As enuNSTimeZone
	Private mdTickSize As Double
	Private mdPriceModifier As Double
	Private mnNumSessions As Integer
	''' <summary>
	''' Intraday session bounds paired by index; the daily grouping and the session search expect
	''' opens in ascending weekly order, and after ProcessSessions each element holds only the
	''' offset GetDateZero extracted from it.
	''' </summary>
	Private madSessionOpen() As Date
	Private madSessionClose() As Date
	' The following session arrays, which define
	' the normal trading days for the EvalPeriod, may include sessions
	' for which no holiday check should be done.
	Private madDailySessionOpen() As Date
	Private madDailySessionClose() As Date
	''' <summary>
	''' Count of used entries in the daily session arrays; ProcessSessions and SetDailySessions set
	''' it together with the arrays.
	''' </summary>
	Private mnNumDailySessions As Integer
	''' <summary>
	''' Decides which sessions on Saturday or Sunday ProcessSessions leaves out of the daily
	''' sessions.
	''' </summary>
	Private mnDailyBarsInWeekend As modTradePeriodUtils.enuDailyBarsInWeekend
	Private mnNumHolidays As Integer
	''' <summary>
	''' Holiday ranges, tested inclusively at both ends by IsHoliday; ProcessSessions does not
	''' reduce them to offsets, so they stay full dates.
	''' </summary>
	Private madHolidayStart() As Date
	Private madHolidayEnd() As Date
	Private mbAllSessions As Boolean
	''' <summary>
	''' Set by ProcessSessions when any session opens and closes on different weekdays.
	''' </summary>
	Private mbOvernightSessions As Boolean
	
	Public Sub New()
		' Initialization
		mnCalculatedTimeZone = enuNSTimeZone.enuTZInvalid
	End Sub
	
	Public Property Symbol() As String
		Get
			Symbol = msSymbol
		End Get
		Set(ByVal Value As String)
			msSymbol = Value
		End Set
	End Property
	
	Public Property Country() As String
		Get
			Country = msCountry
		End Get
		Set(ByVal Value As String)
			msCountry = Value
		End Set
	End Property
	
	Public Property DailyBarsInWeekend() As modTradePeriodUtils.enuDailyBarsInWeekend
		Get
			DailyBarsInWeekend = mnDailyBarsInWeekend
		End Get
		Set(ByVal Value As modTradePeriodUtils.enuDailyBarsInWeekend)
			mnDailyBarsInWeekend = Value
		End Set
	End Property
	
	Public Property Exchange() As String
		Get
			Exchange = msExchange
		End Get
		Set(ByVal Value As String)
			msExchange = Value
		End Set
	End Property
	
	Public Property TimeZone() As CTimeZone
		Get
			TimeZone = moTimeZone
		End Get
		Set(ByVal Value As CTimeZone)
			moTimeZone = Value
		End Set
	End Property
	
	Public Property CalculatedTimeZone() As enuNSTimeZone
		Get
			CalculatedTimeZone = mnCalculatedTimeZone
		End Get
		Set(ByVal Value As enuNSTimeZone)
			mnCalculatedTimeZone = Value
		End Set
	End Property
	
	Public Property TickSize() As Double
		Get
			TickSize = mdTickSize
		End Get
		Set(ByVal Value As Double)
			mdTickSize = Value
		End Set
	End Property
	
	Public Property PriceModifier() As Double
		Get
			PriceModifier = mdPriceModifier
		End Get
		Set(ByVal Value As Double)
			' Out-of-range values fall back to 1: setting 0, a negative value or 2000000 stores 1,
			' while 0.01 and 1000000 are kept as given.
			If Value <= 0 Or Value > 1000000 Then
				Value = 1
			End If
			mdPriceModifier = Value
		End Set
	End Property
	
	Public Property AllSessions() As Boolean
		Get
			AllSessions = mbAllSessions
		End Get
		Set(ByVal bPropVal As Boolean)
			mbAllSessions = bPropVal
		End Set
	End Property
	
	Public Property NumSessions() As Integer
		Get
			NumSessions = mnNumSessions
		End Get
		Set(ByVal Value As Integer)
			mnNumSessions = Value
			' ReDim Preserve keeps the existing times while resizing both arrays to the new count;
			' a count of 0 leaves them empty, and shrinking drops the last sessions.
			ReDim Preserve madSessionOpen(mnNumSessions - 1)
			ReDim Preserve madSessionClose(mnNumSessions - 1)
		End Set
	End Property
	
	Public ReadOnly Property NumDailySessions() As Integer
		Get
			NumDailySessions = mnNumDailySessions
		End Get
	End Property
	
	Public ReadOnly Property HasOvernightSessions() As Boolean
		Get
			HasOvernightSessions = mbOvernightSessions
		End Get
	End Property
	
	Default Public Property SessionOpen(ByVal nIndex As Integer) As Date
		Get
			SessionOpen = madSessionOpen(nIndex)
		End Get
		Set(ByVal Value As Date)
			' Times stored through this indexer pass through FixDate, while SetSessions copies its
			' inputs unchanged.
			madSessionOpen(nIndex) = FixDate(Value)
		End Set
	End Property
	
	Public Property SessionClose(ByVal nIndex As Integer) As Date
		Get
			SessionClose = madSessionClose(nIndex)
		End Get
		Set(ByVal Value As Date)
			madSessionClose(nIndex) = FixDate(Value)
		End Set
	End Property
	
	Public Sub AddSession(ByVal dOpen As Date, ByVal dClose As Date)
		mnNumSessions = mnNumSessions + 1
		ReDim Preserve madSessionOpen(mnNumSessions - 1)
		ReDim Preserve madSessionClose(mnNumSessions - 1)
		' Both ends are converted from the system zone into moTimeZone's zone, so TimeZone must be
		' set before sessions are added. The session is appended, so callers add sessions in
		' weekly order.
		madSessionOpen(mnNumSessions - 1) = goTZManager.ConvertDate(dOpen, enuNSTimeZone.enuTZSystem, moTimeZone.Id, False)
		madSessionClose(mnNumSessions - 1) = goTZManager.ConvertDate(dClose, enuNSTimeZone.enuTZSystem, moTimeZone.Id, False)
	End Sub
	
	Public Sub SetSessions(ByVal nNumSessions As Integer, ByVal adOpen() As Date, ByVal adClose() As Date)
		' ReDim without Preserve makes fresh arrays and Array.Copy fills them from the first
		' nNumSessions input elements, so later edits to the caller's arrays do not reach this
		' object; the inputs must hold at least that many elements.
		ReDim madSessionOpen(nNumSessions - 1)
		Array.Copy(adOpen, 0, madSessionOpen, 0, nNumSessions)
		ReDim madSessionClose(nNumSessions - 1)
		Array.Copy(adClose, 0, madSessionClose, 0, nNumSessions)
		mnNumSessions = nNumSessions
	End Sub
	
	Public Sub SetDailySessions(ByVal nNumSessions As Integer, ByVal adOpen() As Date, ByVal adClose() As Date)
		ReDim madDailySessionOpen(nNumSessions - 1)
		ReDim madDailySessionClose(nNumSessions - 1)
		' The guard lets a zero count skip Array.Copy, so the source arrays may then be Nothing;
		' the ReDim to -1 has already left both arrays empty.
		If nNumSessions > 0 Then
			Array.Copy(adOpen, 0, madDailySessionOpen, 0, nNumSessions)
			Array.Copy(adClose, 0, madDailySessionClose, 0, nNumSessions)
		End If
		mnNumDailySessions = nNumSessions
	End Sub
	
	Public Sub SetHolidays(ByVal nNumHolidays As Integer, ByVal adOpen() As Date, ByVal adClose() As Date)
		ReDim madHolidayStart(nNumHolidays - 1)
		ReDim madHolidayEnd(nNumHolidays - 1)
		' As in SetDailySessions, a zero count skips the copy and leaves empty holiday arrays.
		If nNumHolidays > 0 Then
			Array.Copy(adOpen, 0, madHolidayStart, 0, nNumHolidays)
			Array.Copy(adClose, 0, madHolidayEnd, 0, nNumHolidays)
		End If
		mnNumHolidays = nNumHolidays
	End Sub
	
	Public Sub AddHoliday(ByVal dStart As Date, ByVal dEnd As Date)
		mnNumHolidays = mnNumHolidays + 1
		ReDim Preserve madHolidayStart(mnNumHolidays - 1)
		ReDim Preserve madHolidayEnd(mnNumHolidays - 1)
		' Holiday bounds are converted from the system zone into moTimeZone's zone before FixDate,
		' so TimeZone must be set first.
		dStart = goTZManager.ConvertDate(dStart, enuNSTimeZone.enuTZSystem, moTimeZone.Id, False)
		dEnd = goTZManager.ConvertDate(dEnd, enuNSTimeZone.enuTZSystem, moTimeZone.Id, False)
		madHolidayStart(mnNumHolidays - 1) = FixDate(dStart)
		madHolidayEnd(mnNumHolidays - 1) = FixDate(dEnd)
	End Sub
	
	Public Function GetHolidays(ByRef adHolidayStart() As Date, ByRef adHolidayEnd() As Date) As Integer
		' The caller receives references to this object's own arrays, not copies, so writing
		' through them changes what IsHoliday checks.
		adHolidayStart = madHolidayStart
		adHolidayEnd = madHolidayEnd
		GetHolidays = mnNumHolidays
	End Function
	
	''' <summary>
	''' Builds a second instance whose arrays are filled by the Set methods, so converting it leaves
	''' this object's times untouched; the CTimeZone object is shared by reference.
	''' </summary>
	Public Function GetForTimezone(ByVal nTimeZone As enuNSTimeZone) As CTradePeriod
		Dim oTemp As CTradePeriod
		
		oTemp = New CTradePeriod
		oTemp.Symbol = msSymbol
		oTemp.Country = msCountry
		oTemp.Exchange = msExchange
		oTemp.TimeZone = moTimeZone
		oTemp.TickSize = mdTickSize
		oTemp.PriceModifier = mdPriceModifier
		oTemp.NumSessions = mnNumSessions
		oTemp.AllSessions = mbAllSessions
		oTemp.DailyBarsInWeekend = mnDailyBarsInWeekend
		' The zone must be copied before ConvertToTimeZone so the copy converts from the zone
		' these times are really in.
		oTemp.CalculatedTimeZone = mnCalculatedTimeZone
		' HasOvernightSessions is not among the copied values, so the copy reports False until its
		' own ProcessSessions runs.
		oTemp.SetSessions(mnNumSessions, madSessionOpen, madSessionClose)
		oTemp.SetDailySessions(mnNumDailySessions, madDailySessionOpen, madDailySessionClose)
		oTemp.SetHolidays(mnNumHolidays, madHolidayStart, madHolidayEnd)
		oTemp.ConvertToTimeZone(nTimeZone)
		GetForTimezone = oTemp
	End Function
	
	''' <summary>
	''' Groups the intraday sessions into daily sessions, converts every stored time to nTimeZone,
	''' and then reduces each session time to its GetDateZero offset. Grouping reads weekdays from
	''' the times in the zone they had before this call.
	''' </summary>
	Public Sub ProcessSessions(ByVal nTimeZone As enuNSTimeZone)
		Dim nSession As Integer
		Dim bSkip As Boolean
		Dim nOpen As Integer
		Dim nClose As Integer
		
		mbOvernightSessions = False
		' With no sessions the flag is cleared but the daily arrays and count are left as they
		' were.
		If mnNumSessions <= 0 Then
			Exit Sub
		End If
		
		' Consider the daily sessions.
		mnNumDailySessions = 0
		' Sized for the worst case of one daily session per intraday session, then trimmed after
		' the loop.
		ReDim madDailySessionOpen(mnNumSessions - 1)
		ReDim madDailySessionClose(mnNumSessions - 1)
		
		For nSession = 0 To mnNumSessions - 1
			' Weekday with vbSunday numbers Sunday 1 to Saturday 7, so the weekday comparisons
			' below follow the order Sunday to Saturday.
			nOpen = Weekday(madSessionOpen(nSession), vbSunday)
			nClose = Weekday(madSessionClose(nSession), vbSunday)
			
			' Check for overnight sessions.
			mbOvernightSessions = mbOvernightSessions Or (nOpen <> nClose)
			
			' See if this session is part of a weekend day.
			Select Case mnDailyBarsInWeekend
				' With no weekend daily bars, and any unlisted value, a session is skipped when
				' both of its ends fall on Saturday or Sunday. Daily bars on one weekend day skip
				' only sessions lying wholly on the other. Both days skip none. Skipped
				' sessions remain in the intraday list.
				Case enuDailyBarsInWeekend.enuNoDailyBarsInWeekend
					bSkip = ((nOpen = vbSunday) Or (nOpen = vbSaturday)) And ((nClose = vbSunday) Or (nClose = vbSaturday))
				Case enuDailyBarsInWeekend.enuDailyBarsSaturday
					bSkip = (nOpen = vbSunday) And (nClose = vbSunday)
				Case enuDailyBarsInWeekend.enuDailyBarsSunday
					bSkip = (nOpen = vbSaturday) And (nClose = vbSaturday)
				Case enuDailyBarsInWeekend.enuDailyBarsBothSundaySaturday
					bSkip = False
				Case Else
					bSkip = ((nOpen = vbSunday) Or (nOpen = vbSaturday)) And ((nClose = vbSunday) Or (nClose = vbSaturday))
			End Select
			
			' A session opening on a later weekday than the last daily session's open starts a new
			' daily session; any other session stretches the last one's close. Example: Mon
			' 09:30-12:00, Mon 13:00-16:00 and Tue 09:30-16:00 give Mon 09:30-16:00 and Tue
			' 09:30-16:00.
			If Not bSkip Then
				' Look for an existing daily session open on this day.
				If mnNumDailySessions = 0 Then
					' The first session.
					madDailySessionOpen(mnNumDailySessions) = madSessionOpen(nSession)
					madDailySessionClose(mnNumDailySessions) = madSessionClose(nSession)
					mnNumDailySessions = mnNumDailySessions + 1
				ElseIf nOpen > Weekday(madDailySessionOpen(mnNumDailySessions - 1), vbSunday) Then 
					' The open is greater than the last day of daily sessions.
					' The time could still be less if the day is earlier in
					' the week alphabetically and the time is later in the
					' day, i.e., Mon 10:15 to Tue 10:30.
					madDailySessionOpen(mnNumDailySessions) = madSessionOpen(nSession)
					madDailySessionClose(mnNumDailySessions) = madSessionClose(nSession)
					mnNumDailySessions = mnNumDailySessions + 1
				Else
					' This session is part of an existing daily session: extend it.
					madDailySessionClose(mnNumDailySessions - 1) = madSessionClose(nSession)
				End If
			End If
		Next 
		
		' Trims to the number built; if every session was skipped, both arrays end up empty.
		ReDim Preserve madDailySessionOpen(mnNumDailySessions - 1)
		ReDim Preserve madDailySessionClose(mnNumDailySessions - 1)
		
		' Make sure that all trade times and holiday times
		' are in the TradePeriod's timezone.
		If (mnCalculatedTimeZone <> nTimeZone) Then
			ConvertToTimeZone(nTimeZone)
		End If
		
		For nSession = 0 To mnNumSessions - 1
			' Passing the same element as input and as ByRef output overwrites it with the offset
			' GetDateZero returns, which later methods add back to a base date.
			GetDateZero(madSessionOpen(nSession), madSessionOpen(nSession))
			GetDateZero(madSessionClose(nSession), madSessionClose(nSession))
		Next 
		
		For nSession = 0 To mnNumDailySessions - 1
			GetDateZero(madDailySessionOpen(nSession), madDailySessionOpen(nSession))
			GetDateZero(madDailySessionClose(nSession), madDailySessionClose(nSession))
		Next 
	End Sub
	
	''' <summary>
	''' Converts all stored session, daily-session and holiday times from mnCalculatedTimeZone to
	''' nTimeZone and records the new zone. Holidays pass True as ConvertDate's last argument,
	''' sessions pass False.
	''' </summary>
	Friend Sub ConvertToTimeZone(ByVal nTimeZone As enuNSTimeZone)
		Dim nSession As Integer
		Dim nNumSessions As Integer
		
		' If this has already been converted,
		' do nothing.
		If mnCalculatedTimeZone = nTimeZone Then
			Exit Sub
		End If
		
		' Convert trade times.
		For nSession = 0 To mnNumSessions - 1
			madSessionOpen(nSession) = goTZManager.ConvertDate(madSessionOpen(nSession), mnCalculatedTimeZone, nTimeZone, False)
			madSessionClose(nSession) = goTZManager.ConvertDate(madSessionClose(nSession), mnCalculatedTimeZone, nTimeZone, False)
		Next 
		
		For nSession = 0 To mnNumDailySessions - 1
			madDailySessionOpen(nSession) = goTZManager.ConvertDate(madDailySessionOpen(nSession), mnCalculatedTimeZone, nTimeZone, False)
			madDailySessionClose(nSession) = goTZManager.ConvertDate(madDailySessionClose(nSession), mnCalculatedTimeZone, nTimeZone, False)
		Next 
		
		' Convert holiday times.
		nNumSessions = mnNumHolidays - 1
		For nSession = 0 To nNumSessions
			madHolidayStart(nSession) = goTZManager.ConvertDate(madHolidayStart(nSession), mnCalculatedTimeZone, nTimeZone, True)
			madHolidayEnd(nSession) = goTZManager.ConvertDate(madHolidayEnd(nSession), mnCalculatedTimeZone, nTimeZone, True)
		Next 
		
		mnCalculatedTimeZone = nTimeZone
	End Sub
	
	Public Function MakeTradeDate(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bIgnoreHolidays As Boolean) As Date
		
		' Returns the bar end date for the trade bar that contains the given date, using
		' the given periodicity and compression.
		
		Dim oDateZero As Date
		Dim dGround As Date
		Dim dDaysLater As Date
		Dim nCount As Integer
		
		Dim bDMH As Boolean
		Dim bFound As Boolean
		Dim dFirst As Date
		Dim nSession As Integer
		Dim nMonth As Integer
		Dim bAdjusted As Boolean
		Dim nQuarter As Integer
		Dim nYear As Integer
		' Dates before 1900 return Nothing, the default Date value, rather than a bar.
		If dDate < #1/1/1900# Then
			Return Nothing
		End If
		
		' dGround is the base date and oDateZero the offset compared with the stored session
		' offsets; each result below is rebuilt as base plus an offset.
		dGround = GetDateZero(FixDate(dDate), oDateZero)
		nCount = nCompression
		
		Select Case nPeriodicity
			Case enuPeriodicity.enuPeriodMinutes
				' An offset before the week's first open belongs to the last bar of the previous
				' week's final session.
				If oDateZero < madSessionOpen(0) Then
					dGround = dGround.AddDays(-7)
					dDaysLater = GetLastBarDate(dGround, mnNumSessions - 1, nPeriodicity, nCompression)
				Else
					' bDMH True means the offset equals an open or lies before that session's
					' close, so the bar is the latest grid point at or before it; False means a
					' gap after session nSession, so the bar is that session's last one.
					nSession = GetTradeSessionNumber(oDateZero, nPeriodicity, bDMH)
					If bDMH Then
						dDaysLater = GetMostRecentBarDate(oDateZero, dGround, nSession, nPeriodicity, nCompression)
					ElseIf nSession < 0 Then 
						dGround = dGround.AddDays(-7)
						nSession = mnNumSessions - 1
						dDaysLater = GetLastBarDate(dGround, nSession, nPeriodicity, nCompression)
					Else
						dDaysLater = GetLastBarDate(dGround, nSession, nPeriodicity, nCompression)
					End If
				End If
				
			Case enuPeriodicity.enuPeriodDaily
				' Scans from the last daily session down for the latest open at or before the
				' offset; if none qualifies, the previous week's last daily session is used.
				' Example: opens Mon to Fri 09:30 and a Wednesday 08:00 offset pick Tuesday.
				nSession = mnNumDailySessions - 1
				
				Do While nSession >= 0
					If oDateZero.CompareTo(madDailySessionOpen(nSession)) >= 0 Then
						bFound = True
						Exit Do
					End If
					nSession = nSession - 1
				Loop 
				
				If Not bFound Then
					dGround = dGround.AddDays(-7)
					nSession = mnNumDailySessions - 1
				End If
				If nSession < 0 Then
					nSession = 0
				End If
				dDaysLater = madDailySessionOpen(nSession).AddTicks(dGround.Ticks)
				
				If (nCount > 1) Then
					' This takes into account some specific patterns of holidays, usually around the
					' new year (e.g. when Christmas and New Year first Day are fallen on Sunday and Monday)
					
					If Not (bIgnoreHolidays OrElse Not IsHoliday(dDaysLater)) Then
						nCount = nCount + 1
					End If
					
					Do While nCount > 1
						
						' Going back one day from a bar's open and taking the daily bar at or
						' before it reaches the previous daily bar, passing over days without a
						' daily session.
						dDaysLater = MakeTradeDate(dDaysLater.AddDays(-1), enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
						
						If (bIgnoreHolidays OrElse Not IsHoliday(dDaysLater)) Then
							nCount = nCount - 1
						End If
					Loop 
					
				End If
			Case enuPeriodicity.enuPeriodWeekly
				' Weekly bars use the first daily open of the week; only an offset before it moves
				' the base back, by 7 days per compression unit.
				If (oDateZero < madDailySessionOpen(0)) Then
					dGround = dGround.AddDays(-7 * nCompression)
				End If
				dDaysLater = madDailySessionOpen(0).AddTicks(dGround.Ticks)
			Case enuPeriodicity.enuPeriodMonthly
				' Starts from the daily bar holding dDate and steps back one second at a time
				' through daily bars until the month changes; dFirst keeps the earliest value
				' still in the month.
				dDaysLater = MakeTradeDate(dDate, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
				bAdjusted = False
				
				Do
					nMonth = dDaysLater.Month
					
					Do
						dFirst = dDaysLater
						dDaysLater = MakeTradeDate(dDaysLater.Subtract(DATE_SECOND), enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
						' Once a step lands past day 3, it jumps to day 3 of that month at the
						' same time of day, so only the first days are walked bar by bar. Example:
						' from 15 March the step to 12 March jumps to 3 March, then 2 and 1 March
						' are walked and a February bar ends the loop.
						If dDaysLater.Day > 3 Then
							dDaysLater = DateSerial(Year(dDaysLater), Month(dDaysLater), 3).Add(dDaysLater.TimeOfDay)
							bAdjusted = True
						End If
					Loop  While nMonth = dDaysLater.Month
					
					' Each outer pass moves one month earlier, so compression 2 from 15 March ends
					' on the first daily bar of February.
					nCount = nCount - 1
				Loop  While nCount > 0
				
				' After a jump dFirst may be day 3 at a time that is not a bar. It is replaced by
				' the daily bar at or before it, or by the next bar if that lies in the earlier
				' month, so the result stays inside the month.
				If bAdjusted Then
					dDaysLater = dFirst
					dFirst = MakeTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					If dFirst.Month <> dDaysLater.Month Then
						dFirst = MakeNextTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					End If
				End If
				dDaysLater = dFirst
			' Same walk as the monthly case, with Quarter deciding when the period changes.
			Case enuPeriodicity.enuPeriodQuarterly
				dDaysLater = MakeTradeDate(dDate, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
				bAdjusted = False
				
				Do
					nQuarter = Quarter(dDaysLater)
					
					Do
						dFirst = dDaysLater
						dDaysLater = MakeTradeDate(dDaysLater.Subtract(DATE_SECOND), enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
						If dDaysLater.Day > 3 Then
							dDaysLater = DateSerial(Year(dDaysLater), Month(dDaysLater), 3).Add(dDaysLater.TimeOfDay)
							bAdjusted = True
						End If
					Loop  While nQuarter = Quarter(dDaysLater)
					
					nCount = nCount - 1
				Loop  While nCount > 0
				
				If bAdjusted Then
					dDaysLater = dFirst
					dFirst = MakeTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					If Quarter(dFirst) <> Quarter(dDaysLater) Then
						dFirst = MakeNextTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					End If
				End If
				dDaysLater = dFirst
			' Same walk by year. Besides the day-3 jump, any step landing after January moves to
			' January of that year with the same day and time, so only early January is walked bar
			' by bar.
			Case enuPeriodicity.enuPeriodYearly
				dDaysLater = MakeTradeDate(dDate, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
				bAdjusted = False
				
				Do
					nYear = dDaysLater.Year
					
					Do
						dFirst = dDaysLater
						dDaysLater = MakeTradeDate(dDaysLater.Subtract(DATE_SECOND), enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
						If dDaysLater.Day > 3 Then
							dDaysLater = DateSerial(Year(dDaysLater), Month(dDaysLater), 3).Add(dDaysLater.TimeOfDay)
							bAdjusted = True
						End If
						If Month(dDaysLater) > 1 Then
							dDaysLater = DateSerial(Year(dDaysLater), 1, dDaysLater.Day).Add(dDaysLater.TimeOfDay)
							bAdjusted = True
						End If
					Loop  While nYear = dDaysLater.Year
					
					nCount = nCount - 1
				Loop  While nCount > 0
				
				If bAdjusted Then
					dDaysLater = dFirst
					dFirst = MakeTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					If dFirst.Year <> dDaysLater.Year Then
						dFirst = MakeNextTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					End If
				End If
				dDaysLater = dFirst
			Case Else
				' Any other periodicity raises an error whose message carries the periodicity and
				' compression.
				Err.Raise(vbObjectError + 1000, "CTradePeriod.MakeTradeDate", "Invalid PC: " & nPeriodicity & "/" & nCompression)
		End Select
		Return FixDate(dDaysLater)
	End Function
	
	Public Function MakeNextTradeDate(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bIgnoreHolidays As Boolean) As Date
		' Returns the bar end date for the next trade bar after the one that contains
		' the given date, using the given periodicity and compression.
		
		Dim bDMH As Boolean
		Dim oDateZero As Date
		Dim dGround As Date
		Dim dDaysLater As Date
		Dim nSession As Integer
		Dim nMonth As Integer
		Dim nYear As Integer
		Dim nCount As Integer
		Dim bFound As Boolean
		Dim dNext As Date
		
		If dDate < #1/1/1900# Then
			Return Nothing
		End If
		dDate = FixDate(dDate)
		dGround = GetDateZero(dDate, oDateZero)
		nCount = nCompression
		dNext = dDate
		
		Select Case nPeriodicity
			
			Case enuPeriodicity.enuPeriodMinutes
				bDMH = False
				' At or past the last session's close, within DATE_EPSILON, the next bar is next
				' week's first session open.
				If oDateZero.Ticks - madSessionClose(mnNumSessions - 1).Ticks >= -DATE_EPSILON.Ticks Then
					dGround = dGround.AddDays(7.0#)
					dDaysLater = dGround.AddTicks(madSessionOpen(0).Ticks)
				Else
					' Inside a session the next bar is the current bar plus the compression. If
					' the offset plus the compression reaches the session close, the next
					' session's open is used, or next week's first open after the last session.
					' Example: a 09:30-16:00 session with 30-minute bars and offset 15:40 gives
					' the following session's open, not 16:10.
					nSession = GetTradeSessionNumber(oDateZero, nPeriodicity, bDMH)
					If bDMH Then
						dDaysLater = oDateZero.AddTicks(dGround.Ticks)
						dDaysLater = MakeTradeDate(dDaysLater, nPeriodicity, nCompression, bIgnoreHolidays)
						dDaysLater = dDaysLater.AddMinutes(nCompression)
						dNext = oDateZero.AddMinutes(nCompression)
						If dNext.Ticks - madSessionClose(nSession).Ticks >= -DATE_EPSILON.Ticks Then
							If nSession >= mnNumSessions - 1 Then
								dGround = dGround.AddDays(7.0#)
								dDaysLater = dGround.AddTicks(madSessionOpen(0).Ticks)
							Else
								dDaysLater = dGround.AddTicks(madSessionOpen(nSession + 1).Ticks)
							End If
						End If
					Else
						' In a gap between sessions, or before the first one where the index is
						' -1, the next bar is the following session's open.
						dDaysLater = dGround.AddTicks(madSessionOpen(nSession + 1).Ticks)
					End If
				End If
			Case enuPeriodicity.enuPeriodDaily
				nSession = 0
				
				' Finds the first daily open later than the offset by more than DATE_EPSILON; if
				' there is none, next week's first daily session is used.
				Do While nSession <= mnNumDailySessions - 1
					If oDateZero.Ticks - madDailySessionOpen(nSession).Ticks < -DATE_EPSILON.Ticks Then
						bFound = True
						Exit Do
					End If
					nSession = nSession + 1
				Loop 
				
				If Not bFound Then
					dGround = dGround.AddDays(7.0#)
					nSession = 0
				End If
				dDaysLater = madDailySessionOpen(nSession).AddTicks(dGround.Ticks)
				
				' Compression counts forward over non-holiday daily bars, mirroring the backward
				' count in MakeTradeDate.
				If (nCount > 1) Then
					' This takes into account some specific patterns of holidays, usually around the
					' new year (e.g. when Christmas and New Year first Day are fallen on Sunday and Monday)
					If Not (bIgnoreHolidays OrElse Not IsHoliday(dDaysLater)) Then
						nCount = nCount + 1
					End If
					
					Do While nCount > 1
						dDaysLater = MakeNextTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
						If (bIgnoreHolidays OrElse Not IsHoliday(dDaysLater)) Then
							nCount = nCount - 1
						End If
					Loop 
				End If
				
			Case enuPeriodicity.enuPeriodWeekly
				' Moves the base forward 7 days per compression unit and takes the first daily
				' open of that week.
				dGround = dGround.AddDays(7 * nCompression)
				dDaysLater = madDailySessionOpen(0).AddTicks(dGround.Ticks)
			Case enuPeriodicity.enuPeriodMonthly
				' Each pass moves to the 1st of the next month, with December rolling into January
				' of the next year. If that midnight is not itself a daily bar, the next daily bar
				' after it is taken, so the result is the first daily bar compression months
				' ahead.
				Do
					nMonth = Month(dNext)
					nYear = Year(dNext)
					
					If nMonth = 12 Then
						nMonth = 1
						nYear = nYear + 1
					Else
						nMonth = nMonth + 1
					End If
					dNext = DateSerial(nYear, nMonth, 1)
					If dNext <> MakeTradeDate(dNext, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays) Then
						dNext = MakeNextTradeDate(dNext, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					End If
					
					nCount = nCount - 1
				Loop  While nCount > 0
				dDaysLater = dNext
			Case enuPeriodicity.enuPeriodQuarterly
				Do
					nMonth = Month(dNext)
					nYear = Year(dNext)
					
					If nMonth >= 10 Then
						nMonth = 1
						nYear = nYear + 1
					Else
						' Maps a month to the first month of the next quarter: February gives
						' (1\3)*3+4 = 4 and May gives (4\3)*3+4 = 7; October to December roll over
						' to January of the next year.
						nMonth = (nMonth - 1) \ 3 * 3 + 4
					End If
					
					dNext = DateSerial(nYear, nMonth, 1)
					If dNext <> MakeTradeDate(dNext, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays) Then
						dNext = MakeNextTradeDate(dNext, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
					End If
					
					nCount = nCount - 1
				Loop  While nCount > 0
				dDaysLater = dNext
			Case enuPeriodicity.enuPeriodYearly
				' Jumps straight to 1 January compression years later and moves to the next daily
				' bar when that date is not itself one.
				dDaysLater = DateSerial(Year(dDate) + nCount, 1, 1)
				If dDaysLater <> MakeTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays) Then
					dDaysLater = MakeNextTradeDate(dDaysLater, enuPeriodicity.enuPeriodDaily, 1, bIgnoreHolidays)
				End If
			Case Else
				Err.Raise(vbObjectError + 1000, "CTradePeriod.MakeNextTradeDate", "Invalid PC: " & nPeriodicity & "/" & nCompression)
		End Select
		Return FixDate(dDaysLater)
	End Function
	
	Public Function NumTradeBarsBetween(ByVal dDate1 As Date, ByVal dDate2 As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bIgnoreHolidays As Boolean) As Integer
		Dim oDateZero1 As Date
		Dim oDateZero2 As Date
		Dim dDaysLater As Date
		Dim dGround1 As Date
		Dim dGround2 As Date
		Dim nNumDaysBetween As Integer
		Dim nNumBarsBetween As Integer
		Dim nBarsPerDay As Integer
		Dim nWeekCount As Integer
		Dim dSpan As Double
		
		If (dDate1 < #1/1/1900#) Or (dDate2 < #1/1/1900#) Then
			
			Return 0
		End If
		
		dDate1 = FixDate(dDate1)
		dDate2 = FixDate(dDate2)
		
		' Monthly, quarterly and yearly counts are calendar differences from DateDiff and ignore
		' compression and holidays; 31 January to 1 February counts one month.
		If nPeriodicity = enuPeriodicity.enuPeriodMonthly Then
			Return DateDiff(DateInterval.Month, dDate1, dDate2)
		End If
		If nPeriodicity = enuPeriodicity.enuPeriodQuarterly Then
			Return DateDiff(DateInterval.Quarter, dDate1, dDate2)
		End If
		If nPeriodicity = enuPeriodicity.enuPeriodYearly Then
			Return DateDiff(DateInterval.Year, dDate1, dDate2)
		End If
		
		dGround1 = GetDateZero(dDate1, oDateZero1)
		dGround2 = GetDateZero(dDate2, oDateZero2)
		dGround1 = dGround1.AddDays(7.0#)
		
		' Bars per week: the intraday session count for daily, 1 for weekly, and for minute bars
		' the count from walking MakeTradeDate back from one week past dDate2's base down to that
		' base.
		If nPeriodicity = enuPeriodicity.enuPeriodDaily Then
			nBarsPerDay = mnNumSessions
		ElseIf nPeriodicity = enuPeriodicity.enuPeriodWeekly Then 
			nBarsPerDay = 1
		Else
			
			dDaysLater = dGround2.AddDays(7.0#)
			
			Do While dDaysLater.Ticks - dGround2.Ticks > DATE_EPSILON.Ticks
				nBarsPerDay = nBarsPerDay + 1
				dDaysLater = MakeTradeDate(dDaysLater, nPeriodicity, nCompression, bIgnoreHolidays)
				dDaysLater = FixDate(dDaysLater.AddSeconds(-1))
			Loop 
		End If
		
		' Whole weeks between the two bases, rounded to the nearest integer.
		dSpan = System.Math.Round((dGround2.ToOADate() - dGround1.ToOADate()) / 7, 0)
		
		If dSpan < 0 Then
			nWeekCount = 0
		End If
		
		' Walks back from dDate2, counting one per pass and moving to one second before the bar
		' date MakeTradeDate returns, until the cursor is no more than DATE_EPSILON past dDate1.
		' Equal dates give 0, as does dDate2 before dDate1. With DATE_EPSILON under a second,
		' daily bars from Monday's open to Wednesday's open count 3.
		If (nWeekCount = 0) Then
			dDaysLater = dDate2
			
			Do While dDaysLater.Ticks - dDate1.Ticks > DATE_EPSILON.Ticks
				nNumBarsBetween = nNumBarsBetween + 1
				dDaysLater = MakeTradeDate(dDaysLater, nPeriodicity, nCompression, bIgnoreHolidays)
				dDaysLater = FixDate(dDaysLater.AddSeconds(-1))
			Loop 
			
			NumTradeBarsBetween = nNumBarsBetween
			Exit Function
		End If
		
		dDaysLater = dGround1
		
		Do While dDaysLater.Ticks - dDate1.Ticks >= -DATE_EPSILON.Ticks
			If DateTime.Compare(dDate1, #12/30/1899#) = 0 Then
				nNumBarsBetween = 0
				Exit Do
			End If
			nNumBarsBetween = nNumBarsBetween + 1
			dDaysLater = MakeTradeDate(dDaysLater, nPeriodicity, nCompression, bIgnoreHolidays)
			dDaysLater = dDaysLater.AddSeconds(-1)
		Loop 
		
		dDaysLater = dDate2
		
		Do While dDaysLater.Ticks - dGround2.Ticks >= -DATE_EPSILON.Ticks
			nNumDaysBetween = nNumDaysBetween + 1
			dDaysLater = MakeTradeDate(dDaysLater, nPeriodicity, nCompression, bIgnoreHolidays)
			If DateTime.Compare(dDaysLater, #12/30/1899#) < 0 Then
				nNumDaysBetween = nNumDaysBetween - 1
				Exit Do
			End If
			dDaysLater = dDaysLater.AddSeconds(-1)
		Loop 
		
		NumTradeBarsBetween = nNumBarsBetween + nNumDaysBetween + nBarsPerDay * nWeekCount
		If nPeriodicity = enuPeriodicity.enuPeriodDaily Then
			NumTradeBarsBetween = NumTradeBarsBetween + 1
		End If
	End Function
	
	''' <summary>
	''' Session numbers at or past the count return Nothing; otherwise the stored open offset is
	''' added to dDateZero, which the caller supplies as a base date.
	''' </summary>
	Public Function GetFirstBarOfSession(ByVal dDateZero As Date, ByVal nSessionNumber As Short) As Date
		If nSessionNumber >= mnNumSessions Then
			Return Nothing
		End If
		GetFirstBarOfSession = dDateZero.AddTicks(madSessionOpen(nSessionNumber).Ticks)
	End Function
	
	''' <summary>
	''' Mirrors GetFirstBarOfSession with the stored close offset.
	''' </summary>
	Public Function GetLastBarOfSession(ByVal dDateZero As Date, ByVal nSessionNumber As Short) As Date
		If nSessionNumber >= mnNumSessions Then
			Return Nothing
		End If
		GetLastBarOfSession = dDateZero.AddTicks(madSessionClose(nSessionNumber).Ticks)
	End Function
	
	''' <summary>
	''' Intraday periodicities search the intraday sessions; all others search the daily sessions.
	''' </summary>
	Public Function GetTradeSessionNumber(ByVal dDiffDateZero As Date, ByVal nPeriod As enuPeriodicity, ByRef bDMH As Boolean) As Integer
		If IsIntradayPeriodicity(nPeriod) Then
			GetTradeSessionNumber = GetTradeSessionNumberInternal(madSessionOpen, madSessionClose, mnNumSessions, dDiffDateZero, nPeriod, bDMH)
		Else
			GetTradeSessionNumber = GetTradeSessionNumberInternal(madDailySessionOpen, madDailySessionClose, mnNumDailySessions, dDiffDateZero, nPeriod, bDMH)
		End If
	End Function
	
	''' <summary>
	''' Finds the latest point before the session close on a grid of nCompression-minute steps
	''' anchored at the session open, and adds it to dDateZero. Example: 09:30-16:00 with 30 minutes
	''' gives 390/30-1 = 12 steps, so the start is 15:30; the loop climbs to 16:00, then one step
	''' back gives 15:30.
	''' </summary>
	Private Function GetLastBarDate(ByVal dDateZero As Date, ByVal nSession As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
		Dim dSessionOpen As Date
		Dim dSessionClose As Date
		Dim dTemp As Date
		Dim Duration As Integer
		
		Select Case nPeriodicity
			Case enuPeriodicity.enuPeriodMinutes
				dSessionOpen = madSessionOpen(nSession)
				dSessionClose = madSessionClose(nSession)
				
				' The -1 keeps the start below the close even when CInt rounds up by half a step;
				' 390/60-1 = 5.5 rounds to 6, giving 15:30.
				Duration = CInt((dSessionClose.Ticks - dSessionOpen.Ticks) / (nCompression * DATE_MINUTE.Ticks) - 1)
				dTemp = FixDate(dSessionOpen.AddMinutes(Duration * nCompression))
				Do While dTemp.Ticks - dSessionClose.Ticks < -DATE_EPSILON.Ticks
					dTemp = FixDate(dTemp.AddMinutes(nCompression))
				Loop 
				
				dTemp = dTemp.AddMinutes(-nCompression)
				GetLastBarDate = dTemp.AddTicks(dDateZero.Ticks)
			Case Else
				Err.Raise(vbObjectError + 1000, "CTradePeriod.GetLastBarDate", "Invalid PC: " & nPeriodicity & "/" & nCompression)
		End Select
	End Function
	
	''' <summary>
	''' Returns dDateZero plus the latest grid point at or before dDiffDateZero, anchored at the
	''' session open with nCompression-minute spacing; a point equal to the second counts. Example:
	''' open 09:30, 30 minutes, offset 10:10: 40/30 rounds to 1, the start is 09:30, the loop climbs
	''' to 10:30 and the mismatch steps back to 10:00.
	''' </summary>
	Private Function GetMostRecentBarDate(ByVal dDiffDateZero As Date, ByVal dDateZero As Date, ByVal nSession As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
		Dim dTemp As Date
		Dim Duration As Integer
		
		Select Case nPeriodicity
			Case enuPeriodicity.enuPeriodMinutes
				dTemp = madSessionOpen(nSession)
				Duration = CInt((dDiffDateZero.Ticks - dTemp.Ticks) / (nCompression * DATE_MINUTE.Ticks))
				dTemp = FixDate(dTemp.AddMinutes((Duration - 1) * nCompression))
				Do While dTemp.Ticks - dDiffDateZero.Ticks < -DATE_EPSILON.Ticks
					dTemp = FixDate(dTemp.AddMinutes(nCompression))
				Loop 
				If DateDiff(DateInterval.Second, dTemp, dDiffDateZero) <> 0 Then
					dTemp = dTemp.AddMinutes(-nCompression)
				End If
				GetMostRecentBarDate = dTemp.AddTicks(dDateZero.Ticks)
			Case Else
				Err.Raise(vbObjectError + 1000, "CTradePeriod.GetMostRecentBarDate", "Invalid PC: " & nPeriodicity & "/" & nCompression)
		End Select
	End Function
	
	''' <summary>
	''' Session numbers outside the list chosen by the periodicity, negatives included, return only
	''' the base from GetDateZero; otherwise the base plus that list's open offset.
	''' </summary>
	Public Function SessionOpenDate(ByVal dWeekDate As Date, ByVal nSession As Integer, ByVal nPeriod As enuPeriodicity) As Date
		Dim dDateZero As Date
		Dim dDiffDateZero As Date
		
		dDateZero = GetDateZero(dWeekDate, dDiffDateZero)
		If nSession < 0 Or nSession >= CInt(IIf(IsIntradayPeriodicity(nPeriod), mnNumSessions, mnNumDailySessions)) Then
			SessionOpenDate = dDateZero
		ElseIf IsIntradayPeriodicity(nPeriod) Then 
			SessionOpenDate = dDateZero.AddTicks(madSessionOpen(nSession).Ticks)
		Else
			SessionOpenDate = dDateZero.AddTicks(madDailySessionOpen(nSession).Ticks)
		End If
	End Function
	
	''' <summary>
	''' Mirrors SessionOpenDate with close offsets.
	''' </summary>
	Public Function SessionCloseDate(ByVal dWeekDate As Date, ByVal nSession As Integer, ByVal nPeriod As enuPeriodicity) As Date
		Dim dDateZero As Date
		Dim dDiffDateZero As Date
		
		dDateZero = GetDateZero(dWeekDate, dDiffDateZero)
		If nSession < 0 Or nSession >= CInt(IIf(IsIntradayPeriodicity(nPeriod), mnNumSessions, mnNumDailySessions)) Then
			SessionCloseDate = dDateZero
		ElseIf IsIntradayPeriodicity(nPeriod) Then 
			SessionCloseDate = dDateZero.AddTicks(madSessionClose(nSession).Ticks)
		Else
			SessionCloseDate = dDateZero.AddTicks(madDailySessionClose(nSession).Ticks)
		End If
	End Function
	
	''' <summary>
	''' Returns the open of the session GetTradeSessionNumber assigns to dDate, which for a time in
	''' a gap is the preceding session. Dates before 1900 or an empty session list give Nothing.
	''' </summary>
	Public Function MakeOpenDate(ByVal dDate As Date, ByVal nPeriod As enuPeriodicity) As Date
		Dim oDateZero As Date
		Dim dDiffDateZero As Date
		Dim nSession As Integer
		Dim dLastWeek As Date
		Dim bDMH As Boolean
		
		If (dDate >= #1/1/1900#) AndAlso Not CBool(IIf(IsIntradayPeriodicity(nPeriod), mnNumSessions < 1, mnNumDailySessions < 1)) Then
			
			oDateZero = GetDateZero(dDate, dDiffDateZero)
			nSession = GetTradeSessionNumber(dDiffDateZero, nPeriod, bDMH)
			' Before the first session, session 0 is used and dDate moves to one second before its
			' base plus seven days; SessionOpenDate then takes its base from that moved date.
			If nSession < 0 Then
				nSession = 0
				dLastWeek = oDateZero.AddDays(7.0#)
				dDate = dLastWeek.AddSeconds(-1)
			End If
			MakeOpenDate = SessionOpenDate(dDate, nSession, nPeriod)
		Else
			Return Nothing
		End If
	End Function
	
	''' <summary>
	''' Returns the close of the session holding dDate, or of the preceding session when dDate falls
	''' in a gap.
	''' </summary>
	Public Function MakeCloseDate(ByVal dDate As Date, ByVal nPeriod As enuPeriodicity) As Date
		Dim oDateZero As Date
		Dim dDiffDateZero As Date
		Dim nSession As Integer
		Dim dLastWeek As Date
		Dim bDMH As Boolean
		
		If (dDate >= #1/1/1900#) AndAlso Not CBool(IIf(IsIntradayPeriodicity(nPeriod), mnNumSessions < 1, mnNumDailySessions < 1)) Then
			
			oDateZero = GetDateZero(dDate, dDiffDateZero)
			nSession = GetTradeSessionNumber(dDiffDateZero, nPeriod, bDMH)
			' Before the first session, the last session is used and dDate moves to one second
			' after its base minus seven days, so its close is taken from the base derived from
			' that earlier date.
			If nSession < 0 Then
				nSession = CInt(IIf(IsIntradayPeriodicity(nPeriod), mnNumSessions - 1, mnNumDailySessions - 1))
				dLastWeek = oDateZero.AddDays(-7)
				dDate = dLastWeek.AddSeconds(1)
			End If
			MakeCloseDate = SessionCloseDate(dDate, nSession, nPeriod)
		Else
			Return Nothing
		End If
	End Function
	
	''' <summary>
	''' Scans the holiday ranges in order with inclusive bounds after FixDate; it returns False when
	''' no range holds the date, including when there are none.
	''' </summary>
	Public Function IsHoliday(ByVal dDate As Date) As Boolean
		Dim nHoliday As Integer
		Dim nNumHolidays As Integer
		
		dDate = FixDate(dDate)
		nNumHolidays = mnNumHolidays - 1
		For nHoliday = 0 To nNumHolidays
			If (dDate >= madHolidayStart(nHoliday)) And (dDate <= madHolidayEnd(nHoliday)) Then
				IsHoliday = True
				Exit Function
			End If
		Next 
	End Function
	
	Public Function FixDateDST(ByVal dDate As Date) As Date
		Dim bUserDateInDST As Boolean
		Dim bSystemDateInDST As Boolean
		
		' Uses the TimeZone to translate a date from
		' the System TimeZone to the CTradePeriod's TimeZone.
		' 1. if both TradePeriod and System are in DST, no change
		' 2. if both TradePeriod and System are in standard time,
		'	 no change
		' 3. if TradePeriod is in DST and System is not, compute
		'	 the equivalent date in the system's timezone
		'	 (i.e. subtract the system bias from the TradePeriod's daylight bias)
		' 4. if system is in DST and TradePeriod is not, shift the
		'	 date by the system daylight bias
		bSystemDateInDST = goSystemTimeZone.DateInDaylightRange(dDate)
		bUserDateInDST = moTimeZone.DateInDaylightRange(dDate)
		
		If bUserDateInDST And Not bSystemDateInDST Then
			FixDateDST = dDate.AddMinutes(moTimeZone.DaylightBias)
		ElseIf bSystemDateInDST And Not bUserDateInDST Then 
			FixDateDST = dDate.AddMinutes(-goSystemTimeZone.DaylightBias)
		Else
			FixDateDST = dDate
		End If
	End Function
	
	''' <summary>
	''' Applies the opposite shifts to FixDateDST, so it undoes it only when the DST checks on the
	''' shifted date agree with those on the original; near a transition they can differ.
	''' </summary>
	Public Function UnfixDateDST(ByVal dDate As Date) As Date
		Dim bUserDateInDST As Boolean
		Dim bSystemDateInDST As Boolean
		
		' Uses the TimeZone to translate a date from
		' the CTradePeriod's TimeZone to the SystemTimeZone.
		' 1. if both TradePeriod and System are in DST, no change
		' 2. if both TradePeriod and System are in standard time,
		'	 no change
		' 3. if TradePeriod is in DST and System is not, compute
		'	 the equivalent date in the system's timezone
		'	 (i.e. subtract the system bias from the TradePeriod's daylight bias)
		' 4. if system is in DST and TradePeriod is not, shift
		'	 the date by the system daylight bias
		bSystemDateInDST = goSystemTimeZone.DateInDaylightRange(dDate)
		bUserDateInDST = moTimeZone.DateInDaylightRange(dDate)
		
		If bUserDateInDST And Not bSystemDateInDST Then
			UnfixDateDST = dDate.AddMinutes(-moTimeZone.DaylightBias)
		ElseIf bSystemDateInDST And Not bUserDateInDST Then 
			UnfixDateDST = dDate.AddMinutes(goSystemTimeZone.DaylightBias)
		Else
			UnfixDateDST = dDate
		End If
	End Function
	
	''' <summary>
	''' Returns 3 for no sessions and 1 when a session opens after its close. It returns 2 when an
	''' open or close lies strictly inside another session, and 0 otherwise. Each session's order
	''' check runs before its overlap checks, so the code returned can depend on session order.
	''' </summary>
	Public Function Validate() As Short
		
		' Returns 0 if the TradeSessions have been correctly set up,
		' otherwise, returns an error code.
		
		Dim nSession As Integer
		Dim nOtherSession As Integer
		Dim bCross As Boolean
		
		If mnNumSessions <= 0 Then
			Return 3
		End If
		
		' Ensure correct array length.
		If madSessionOpen.Length <> mnNumSessions Then
			' ReDim Preserve brings both arrays to the session count, cutting them or padding with
			' default dates, so the loops below stay in bounds.
			ReDim Preserve madSessionOpen(mnNumSessions - 1)
			ReDim Preserve madSessionClose(mnNumSessions - 1)
		End If
		
		' Check for open later than close.
		For nSession = 0 To mnNumSessions - 1
			If madSessionOpen(nSession).CompareTo(madSessionClose(nSession)) > 0 Then
				Return 1
			End If
			
			' Check for overlapping sessions.
			For nOtherSession = 0 To mnNumSessions - 1
				If nOtherSession <> nSession Then
					' Check whether open or close is within
					' another session.
					bCross = (madSessionOpen(nSession).CompareTo(madSessionOpen(nOtherSession)) > 0) And (madSessionOpen(nSession).CompareTo(madSessionClose(nOtherSession)) < 0)
					If bCross Then Return 2
					bCross = (madSessionClose(nSession).CompareTo(madSessionOpen(nOtherSession)) > 0) And (madSessionClose(nSession).CompareTo(madSessionClose(nOtherSession)) < 0)
					If bCross Then Return 2
				End If
			Next 
		Next 
		
		Return 0
	End Function
	
	''' <summary>
	''' Returns the index of the last session whose open is at or before dDiffDateZero, or -1 before
	''' the first open. bDMH is set when the time equals that open or is before its close. With Mon
	''' 09:30-16:00 and Tue 09:30-16:00, Mon 12:00 gives 0 and True, Mon 17:00 gives 0 and False,
	''' and a Sunday time gives -1.
	''' </summary>
	Private Function GetTradeSessionNumberInternal(ByRef adSessionOpen() As Date, ByRef adSessionClose() As Date, ByVal nNumSessions As Integer, ByVal dDiffDateZero As Date, ByVal nPeriod As enuPeriodicity, ByRef bDMH As Boolean) As Integer
		Dim bFound As Boolean
		Dim nSession As Integer
		Dim dOpenTime As Date
		
		dOpenTime = adSessionOpen(0)
		
		For nSession = 0 To nNumSessions - 1
			dOpenTime = adSessionOpen(nSession)
			If (dDiffDateZero = dOpenTime) And (Not bFound) Then
				bDMH = True
				GetTradeSessionNumberInternal = nSession
				Exit Function
			End If
			If (dDiffDateZero < dOpenTime) And (Not bFound) Then
				GetTradeSessionNumberInternal = nSession - 1
				bFound = True
			End If
			' Until a later open is found this keeps the answer at the last session, covering
			' times past every open; the later-open branch above then overrides it.
			If dDiffDateZero > dOpenTime Then
				GetTradeSessionNumberInternal = nNumSessions - 1
			End If
		Next 
		
		' Must be closed. Look for a session close window.
		If GetTradeSessionNumberInternal >= 0 Then
			If (dDiffDateZero < adSessionClose(GetTradeSessionNumberInternal)) Then
				bDMH = True
			Else
				bDMH = False
			End If
		Else
			bDMH = False
		End If
	End Function
	
	Private Function Quarter(ByVal dDate As Date) As Integer
		' Months 1-3 give 1, 4-6 give 2, and so on; May gives (4\3)+1 = 2.
		Quarter = ((dDate.Month - 1) \ 3) + 1
	End Function
End Class
