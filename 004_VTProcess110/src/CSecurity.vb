' Collects authorization flags for individual features and numbered system libraries. For each
' check it raises one event and reads back the verdict. Each check fills a fresh 128-byte buffer
' from Rnd, wraps it in a VelnoMex.CSecurityDescriptor and raises both; the attached handlers
' decide, and the class stores descriptor.Authorized in a private Boolean or, for libraries, in an
' array indexed by library ID. Initialize must run before the query functions, which only return
' stored flags, and AuthorizedSystem indexes the array Initialize creates. SystemsAuthorization
' re-checks one library later, first moving onto the thread that owns gfrmThreadSynch. Customer
' number, user name and company are read from an INI file on each access.
Option Strict Off
Option Explicit On

Imports ZenveLor.VTBaseGlobals
Imports VelnoMex.modUtilityMain
Imports VelnoMex.CIni
Imports ZenveLor
''' <summary>
''' The three GUIDs give the class, interface and event identities, so the Public events can be sunk
''' by COM clients as well as .NET handlers. The Friend members are reachable only from inside this
''' assembly.
''' </summary>
<ComClass("DF64787B-C5A8-412D-B500-FF0981CECF3E", "9F118965-CDB1-4213-BB03-FE900B28B71E", "2B21EB74-7B7B-4D94-B127-70394EAA8BA5")> Public Class CSecurity
	
	''' <summary>
	''' Raised by SystemsAuthorization before the library is re-checked. It carries the library ID,
	''' the system file passed in and the library's name, or "Unknown" when no library object was
	''' given.
	''' </summary>
	Public Event UpdateSystemsAuthorization(ByVal nLibraryID As Integer, ByVal sSysFile As String, ByVal sName As String)
	
	''' <summary>
	''' Raised once per library ID by InitializeSystem. The key array is passed ByRef, so a handler
	''' may replace it. The verdict is read from the descriptor's Authorized property as soon as the
	''' event returns. With no handler attached the raise does nothing, and the stored flag is
	''' whatever the descriptor reports as constructed.
	''' </summary>
	Public Event AuthorizeSystem(ByRef abKey() As Byte, ByVal nClassID As Integer, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	
	''' <summary>
	''' Each feature event below follows the AuthorizeSystem contract without a library ID. It is
	''' raised during Initialize with the key ByRef, and afterwards oSecurityDescriptor.Authorized
	''' is copied into the matching field. The four NSP events are raised twice there (see
	''' Initialize).
	''' </summary>
	Public Event AuthorizeAdvancedCycleTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM2Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM2Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM2Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM3Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM3Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM3Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM4Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM4Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeARM4Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeBrokerage(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeCPRM3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeCPRM4(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeCPRM5(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeDynamicTarget(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeEliteTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeETFTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeFOLIOfn(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeFulcrum(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeFulcrumBlock(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeFutures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeFuturesTradeCalculator(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeGroupTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeGroupTrader3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeGXTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeDalveDex(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeHotStrategyFinder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeMoneyZone(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeMoneyZone2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeDalrizaInternal(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeNSP31(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeNSP33(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeNSP35(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeNSP41(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizePrivoTra(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeEqualizer(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeOptionsModule(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeOptionsModule2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeOptionsModule3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeOptionsModule4(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizePairTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizePatternRecognition(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizePRO(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeProfitView(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeRecurring(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeRT(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeRTM7(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeRTX3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeSeasonality(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeSeasonality2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeStrategyBuilder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeStrategyWizard3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeAdvancedChartTypes(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeScope(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeScope2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeProcessorClient(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeProcessorServer(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeTradeThrottle(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeMVX15(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeXPress(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	Public Event AuthorizeXLS19(ByRef abKey() As Byte, ByVal oSecurityDescriptor As VelnoMex.CSecurityDescriptor)
	''' <summary>
	''' Path of the INI file that CustomerNumber, UserName and Company read from each time they are
	''' accessed.
	''' </summary>
	Private msPath As String
	''' <summary>
	''' Set from the AuthorizeXPress verdict, not from an event of its own name, and returned by
	''' OTXpress.
	''' </summary>
	Private mbOTXpress As Boolean
	''' <summary>
	''' Each mbAuthorized flag holds the verdict of its Authorize event from the last time that
	''' event was raised. Until then it is False, the default for a Boolean field. The getters below
	''' return these flags as stored and never raise the events again.
	''' </summary>
	Private mbAuthorizedFutures As Boolean
	Private mbAuthorizedRT As Boolean
	Private mbAuthorizedPRO As Boolean
	Private mbAuthorizedGXTrader As Boolean
	Private mbAuthorizedDalveDex As Boolean
	Private mbAuthorizedStrategyBuilder As Boolean
	Private mbAuthorizedPatterns As Boolean
	Private mbAuthorizedCPRM3 As Boolean
	Private mbAuthorizedCPRM4 As Boolean
	Private mbAuthorizedCPRM5 As Boolean
	Private mbAuthorizedAdvancedCycleTrader As Boolean
	Private mbAuthorizedARM2Stocks As Boolean
	Private mbAuthorizedARM2Futures As Boolean
	Private mbAuthorizedARM2Funds As Boolean
	Private mbAuthorizedARM3Stocks As Boolean
	Private mbAuthorizedARM3Futures As Boolean
	Private mbAuthorizedARM3Funds As Boolean
	Private mbAuthorizedARM4Stocks As Boolean
	Private mbAuthorizedARM4Futures As Boolean
	Private mbAuthorizedARM4Funds As Boolean
	Private mbAuthorizedDynamicTarget As Boolean
	Private mbAuthorizedGroupTrader As Boolean
	Private mbAuthorizedGroupTrader3 As Boolean
	Private mbAuthorizedBrokerage As Boolean
	Private mbAuthorizedEliteTrader As Boolean
	''' <summary>
	''' Fed by AuthorizeETFTrader and returned by AuthorizedETFTrader, despite the shorter spelling
	''' of the field name.
	''' </summary>
	Private mbAuthorizedETFrader As Boolean
	Private mbAuthorizedFuturesTradeCalculator As Boolean
	Private mbAuthorizedFOLIOfn As Boolean
	Private mbAuthorizedFulcrum As Boolean
	Private mbAuthorizedFulcrumBlock As Boolean
	Private mbAuthorizedHotStrategyFinder As Boolean
	Private mbAuthorizedMoneyZone As Boolean
	Private mbAuthorizedMoneyZone2 As Boolean
	Private mbAuthorizedDalrizaInternal As Boolean
	Private mbAuthorizedNSP31 As Boolean
	Private mbAuthorizedNSP33 As Boolean
	Private mbAuthorizedNSP35 As Boolean
	Private mbAuthorizedNSP41 As Boolean
	Private mbAuthorizedPrivoTra As Boolean
	Private mbAuthorizedTradeEqualizer As Boolean
	Private mbAuthorizedOptionsModule As Boolean
	Private mbAuthorizedOptionsModule2 As Boolean
	Private mbAuthorizedOptionsModule3 As Boolean
	Private mbAuthorizedOptionsModule4 As Boolean
	Private mbAuthorizedPairTrader As Boolean
	Private mbAuthorizedProfitView As Boolean
	Private mbAuthorizedRecurring As Boolean
	Private mbAuthorizedRTM7 As Boolean
	Private mbAuthorizedRTX3 As Boolean
	Private mbAuthorizedSeasonality As Boolean
	Private mbAuthorizedSeasonality2 As Boolean
	Private mbAuthorizedStrategyWizard3 As Boolean
	''' <summary>
	''' Fed by the AuthorizeTradeAdvancedChartTypes event; the event and field names differ.
	''' </summary>
	Private mbAuthorizedTradeOnAdvancedChartTypes As Boolean
	Private mbAuthorizedTradeScope As Boolean
	Private mbAuthorizedTradeScope2 As Boolean
	Private mbAuthorizedTradeProcessorClient As Boolean
	Private mbAuthorizedTradeProcessorServer As Boolean
	Private mbAuthorizedTradeThrottle As Boolean
	Private mbAuthorizedMVX15 As Boolean
	Private mbAuthorizedXLS19 As Boolean
	
	''' <summary>
	''' Library verdicts indexed directly by library ID. After Initialize, slot 0 is True and slots
	''' that were never checked are False. InitializeSystem grows the array on demand to fit the ID
	''' it is given, so gaps between checked IDs stay False.
	''' </summary>
	Private mabSystemAuthorized() As Boolean
	Private mbInitialized As Boolean
	''' <summary>
	''' Rebuilds every authorization flag. It resets the library array to one slot, checks each
	''' known library ID, then raises each feature event in turn. Every step overwrites earlier
	''' results, so a second call discards earlier verdicts, including those made by
	''' SystemsAuthorization. An exception from any handler stops the sequence and leaves the later
	''' flags at their previous values.
	''' </summary>
	Friend Sub Initialize()
		
		' One buffer of 128 bytes (indices 0 to 127) is reused for all feature checks in this
		' method. It is refilled before each raise, so every check gets its own new bytes.
		Dim Str_Renamed(127) As Byte
		Dim i As Integer
		Dim oSecurityDescriptor As VelnoMex.CSecurityDescriptor
		' ReDim discards all library verdicts from earlier calls. Slot 0 is marked authorized
		' directly and never goes through an event.
		ReDim mabSystemAuthorized(0)
		mabSystemAuthorized(0) = True
		' IDs are checked in ascending order, with gaps at 216, 261 to 265 and 267. Those IDs keep
		' False unless SystemsAuthorization asks for them later. Each call grows the array to its
		' ID, so after 268 the array has 269 slots (0 to 268). IDs 215, 220, 225 and 230 also
		' start the matching NSP check inside InitializeSystem.
		InitializeSystem(200)
		InitializeSystem(201)
		InitializeSystem(202)
		InitializeSystem(203)
		InitializeSystem(204)
		InitializeSystem(205)
		InitializeSystem(206)
		InitializeSystem(207)
		InitializeSystem(208)
		InitializeSystem(209)
		InitializeSystem(210)
		InitializeSystem(211)
		InitializeSystem(212)
		InitializeSystem(213)
		InitializeSystem(214)
		InitializeSystem(215)
		InitializeSystem(217)
		InitializeSystem(218)
		InitializeSystem(219)
		InitializeSystem(220)
		InitializeSystem(221)
		InitializeSystem(222)
		InitializeSystem(223)
		InitializeSystem(224)
		InitializeSystem(225)
		InitializeSystem(226)
		InitializeSystem(227)
		InitializeSystem(228)
		InitializeSystem(229)
		InitializeSystem(230)
		InitializeSystem(231)
		InitializeSystem(232)
		InitializeSystem(233)
		InitializeSystem(234)
		InitializeSystem(235)
		InitializeSystem(236)
		InitializeSystem(237)
		InitializeSystem(238)
		InitializeSystem(239)
		InitializeSystem(240)
		InitializeSystem(241)
		InitializeSystem(242)
		InitializeSystem(243)
		InitializeSystem(244)
		InitializeSystem(245)
		InitializeSystem(246)
		InitializeSystem(247)
		InitializeSystem(248)
		InitializeSystem(249)
		InitializeSystem(250)
		InitializeSystem(251)
		InitializeSystem(252)
		InitializeSystem(253)
		InitializeSystem(254)
		InitializeSystem(255)
		InitializeSystem(256)
		InitializeSystem(257)
		InitializeSystem(258)
		InitializeSystem(259)
		InitializeSystem(260)
		InitializeSystem(266)
		InitializeSystem(268)
		
		' 255 * Rnd() lies in [0, 255), and CByte rounds to the nearest integer with ties to even,
		' so each byte ranges from 0 to 255. For example, Rnd 0.998 gives 254.49, which becomes
		' 254, and 0.999 gives 254.745, which becomes 255.
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		' The descriptor is built from the current buffer and raised together with it. The flag
		' stored next is read back from this same descriptor after the handlers have run.
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' Handlers run one after another on the calling thread before RaiseEvent returns.
		' Initialize does no thread marshalling itself, so handlers run on whatever thread calls
		' it, unlike SystemsAuthorization.
		RaiseEvent AuthorizeStrategyBuilder(Str_Renamed, oSecurityDescriptor)
		' This one flag drives AuthorizedEditFlowchart and is also one of the seven inputs of
		' AuthorizedRunAdvancedStrategies.
		mbAuthorizedStrategyBuilder = oSecurityDescriptor.Authorized
		
		' Each later block repeats the same four steps: refill, new descriptor, raise, store. Only
		' the event and the target field change. The order of the blocks is the order in which
		' handlers see the requests.
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizePatternRecognition(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedPatterns = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeCPRM3(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedCPRM3 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeCPRM4(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedCPRM4 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeCPRM5(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedCPRM5 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeAdvancedCycleTrader(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedAdvancedCycleTrader = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' ARM2, ARM3 and ARM4 each get three separate checks, for stocks, futures and funds.
		' AuthorizedARM2, AuthorizedARM3 and AuthorizedARM4 later choose among them by symbol
		' type.
		RaiseEvent AuthorizeARM2Stocks(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM2Stocks = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM2Futures(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM2Futures = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM2Funds(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM2Funds = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' Str_Renamed is passed ByRef, so a handler that assigns a new array changes what the
		' variable refers to. The next refill loop then fills that array up to its own Length.
		RaiseEvent AuthorizeARM3Stocks(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM3Stocks = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM3Futures(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM3Futures = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM3Funds(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM3Funds = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM4Stocks(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM4Stocks = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM4Futures(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM4Futures = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeARM4Funds(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedARM4Funds = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' The XPress verdict goes into mbOTXpress, which OTXpress returns.
		RaiseEvent AuthorizeXPress(Str_Renamed, oSecurityDescriptor)
		mbOTXpress = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' AuthorizedProfile reads this flag for profiles of the futures type.
		RaiseEvent AuthorizeFutures(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedFutures = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' AuthorizedProfile reads this flag for the RT and RTCV profile modes.
		RaiseEvent AuthorizeRT(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedRT = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizePRO(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedPRO = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeGXTrader(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedGXTrader = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeDalveDex(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedDalveDex = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeGroupTrader(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedGroupTrader = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeGroupTrader3(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedGroupTrader3 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeBrokerage(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedBrokerage = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeFuturesTradeCalculator(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedFuturesTradeCalculator = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeTradeScope(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeScope = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeTradeScope2(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeScope2 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' The verdict for this event lands in mbAuthorizedTradeOnAdvancedChartTypes, whose name
		' differs from the event's.
		RaiseEvent AuthorizeTradeAdvancedChartTypes(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeOnAdvancedChartTypes = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeTradeProcessorClient(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeProcessorClient = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeTradeProcessorServer(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeProcessorServer = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeEliteTrader(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedEliteTrader = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' The target field is spelled mbAuthorizedETFrader; AuthorizedETFTrader returns it.
		RaiseEvent AuthorizeETFTrader(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedETFrader = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeFOLIOfn(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedFOLIOfn = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeFulcrum(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedFulcrum = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeFulcrumBlock(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedFulcrumBlock = oSecurityDescriptor.Authorized
		
		' The four NSP checks have already run inside InitializeSystem for IDs 215, 220, 225 and
		' 230. Calling them here raises each NSP event a second time with a new buffer, and the
		' later verdict replaces the earlier one.
		InitializeNSP31()
		InitializeNSP33()
		InitializeNSP35()
		InitializeNSP41()
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeHotStrategyFinder(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedHotStrategyFinder = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeSeasonality(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedSeasonality = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeMoneyZone(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedMoneyZone = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeMoneyZone2(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedMoneyZone2 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizePrivoTra(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedPrivoTra = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeTradeEqualizer(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeEqualizer = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeOptionsModule(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedOptionsModule = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeOptionsModule2(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedOptionsModule2 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeOptionsModule3(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedOptionsModule3 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeOptionsModule4(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedOptionsModule4 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeDalrizaInternal(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedDalrizaInternal = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizePairTrader(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedPairTrader = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeDynamicTarget(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedDynamicTarget = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeProfitView(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedProfitView = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeRTM7(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedRTM7 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeRTX3(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedRTX3 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeSeasonality2(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedSeasonality2 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeStrategyWizard3(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedStrategyWizard3 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeTradeThrottle(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedTradeThrottle = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeMVX15(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedMVX15 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeXLS19(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedXLS19 = oSecurityDescriptor.Authorized
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' This is the last raise. mbInitialized becomes True only after it returns, so an
		' exception from any handler above leaves it False.
		RaiseEvent AuthorizeRecurring(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedRecurring = oSecurityDescriptor.Authorized
		mbInitialized = True
	End Sub
	
	''' <summary>
	''' Uses the same single-check pattern as the blocks in Initialize, but with its own local
	''' buffer. That lets InitializeSystem call it partway through Initialize without disturbing
	''' Initialize's buffer. It runs for library ID 215 and once more directly from Initialize.
	''' </summary>
	Private Sub InitializeNSP31()
		Dim Str_Renamed(127) As Byte
		Dim i As Integer
		Dim oSecurityDescriptor As VelnoMex.CSecurityDescriptor
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeNSP31(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedNSP31 = oSecurityDescriptor.Authorized
	End Sub
	
	''' <summary>
	''' The same check as InitializeNSP31, for AuthorizeNSP33 into mbAuthorizedNSP33. It runs for
	''' library ID 220 and directly from Initialize.
	''' </summary>
	Private Sub InitializeNSP33()
		Dim Str_Renamed(127) As Byte
		Dim i As Integer
		Dim oSecurityDescriptor As VelnoMex.CSecurityDescriptor
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeNSP33(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedNSP33 = oSecurityDescriptor.Authorized
	End Sub
	
	''' <summary>
	''' The same check as InitializeNSP31, for AuthorizeNSP35 into mbAuthorizedNSP35. It runs for
	''' library ID 225 and directly from Initialize.
	''' </summary>
	Private Sub InitializeNSP35()
		Dim Str_Renamed(127) As Byte
		Dim i As Integer
		Dim oSecurityDescriptor As VelnoMex.CSecurityDescriptor
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeNSP35(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedNSP35 = oSecurityDescriptor.Authorized
	End Sub
	
	''' <summary>
	''' The same check as InitializeNSP31, for AuthorizeNSP41 into mbAuthorizedNSP41. It runs for
	''' library ID 230 and directly from Initialize.
	''' </summary>
	Private Sub InitializeNSP41()
		Dim Str_Renamed(127) As Byte
		Dim i As Integer
		Dim oSecurityDescriptor As VelnoMex.CSecurityDescriptor
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		RaiseEvent AuthorizeNSP41(Str_Renamed, oSecurityDescriptor)
		mbAuthorizedNSP41 = oSecurityDescriptor.Authorized
	End Sub
	
	''' <summary>
	''' Re-checks one library after it changes. UpdateSystemsAuthorization handlers are notified
	''' first, then AuthorizeSystem is raised for the ID and its slot in mabSystemAuthorized is
	''' overwritten. It may be called from any thread, because the work is moved onto the thread
	''' that owns gfrmThreadSynch.
	''' </summary>
	Friend Sub SystemsAuthorization(ByVal oLibrary As ZenveLor.CLibraryBase, _
	     ByVal nLibraryID As Integer, ByVal sSysFile As String)
		Dim sName As String
		' Off that thread, the arguments are packed into an array in parameter order, and the
		' method calls itself on the owning thread through Invoke, which waits for it to finish.
		' There InvokeRequired is False and the normal path runs. The early exit keeps the event
		' from also being raised on the original thread.
		If gfrmThreadSynch.InvokeRequired = True Then
			Dim oParams(2) As Object
			oParams(0) = oLibrary
			oParams(1) = nLibraryID
			oParams(2) = sSysFile
			gfrmThreadSynch.Invoke(New DelegateSystemsAuthorization(AddressOf SystemsAuthorization), oParams)
			Exit Sub
		End If
		' A missing library object still produces an update; its name is reported as "Unknown".
		If oLibrary Is Nothing Then
			sName = "Unknown"
		Else
			sName = oLibrary.Name
		End If
		RaiseEvent UpdateSystemsAuthorization(nLibraryID, sSysFile, sName)
		' Runs after the notification, so the AuthorizeSystem handlers for this ID run after the
		' UpdateSystemsAuthorization handlers. An ID beyond the array's end grows the array. IDs
		' 215, 220, 225 and 230 also refresh their NSP flag.
		InitializeSystem(nLibraryID)
	End Sub
	''' <summary>
	''' The signature matches SystemsAuthorization exactly, because Invoke binds the three elements
	''' of oParams to it by position.
	''' </summary>
	Private Delegate Sub DelegateSystemsAuthorization(ByVal oLibrary As ZenveLor.CLibraryBase, _
	                                                  ByVal nLibraryID As Integer, ByVal sSysFile As String)
	
	''' <summary>
	''' Asks the handlers about one library ID and stores the verdict at that index; a negative ID
	''' fails at the array store. For example, after Initialize's ReDim the array has 1 slot. ID 200
	''' then grows it to 201 slots (0 to 200), with slots 1 to 199 False. A later ID 150 already
	''' fits and causes no resize.
	''' </summary>
	Private Sub InitializeSystem(ByVal nLibraryID As Integer)
		
		Dim Str_Renamed(127) As Byte
		Dim i As Integer
		Dim oSecurityDescriptor As VelnoMex.CSecurityDescriptor
		' ReDim Preserve keeps the earlier verdicts, and the new slots start False.
		If nLibraryID >= mabSystemAuthorized.Length Then
			ReDim Preserve mabSystemAuthorized(nLibraryID)
		End If
		
		For i = 0 To Str_Renamed.Length - 1
			Str_Renamed(i) = CByte(255 * Rnd())
		Next i
		oSecurityDescriptor = New VelnoMex.CSecurityDescriptor(Str_Renamed)
		' The library ID travels with the key, so a single handler can answer for every library.
		RaiseEvent AuthorizeSystem(Str_Renamed, nLibraryID, oSecurityDescriptor)
		mabSystemAuthorized(nLibraryID) = oSecurityDescriptor.Authorized
		' These four IDs also pull in a dedicated NSP check, so re-checking one of these libraries
		' through SystemsAuthorization refreshes the matching NSP flag as well. For the VT_NSP
		' constants, AuthorizedSystem answers from those flags rather than from this array.
		If nLibraryID = 215 Then
			InitializeNSP31()
		End If
		If nLibraryID = 220 Then
			InitializeNSP33()
		End If
		If nLibraryID = 225 Then
			InitializeNSP35()
		End If
		If nLibraryID = 230 Then
			InitializeNSP41()
		End If
	End Sub
	
	''' <summary>
	''' Read from the INI file on each access; nothing is cached. IsNumeric guards CInt. "1234"
	''' gives 1234, "12.6" rounds to 13, "12.5" rounds to 12 (ties to even), and "abc" or an empty
	''' value gives 0. Numeric text outside the Integer range, such as "3000000000", passes
	''' IsNumeric and makes CInt throw an OverflowException.
	''' </summary>
	Friend ReadOnly Property CustomerNumber() As Integer
		Get
			Dim value As String
			' Key "1" in section KEYS_LNG, with "0" passed as the fallback argument.
			value = LoadStringFromIni(msPath, "KEYS_LNG", "1", "0")
			If IsNumeric(value) Then
				CustomerNumber = CInt(value)
			Else
				CustomerNumber = 0
			End If
		End Get
	End Property
	
	Friend ReadOnly Property UserName() As String
		Get
			' Key "2" in section KEYS_STR, with an empty fallback. Company reads key "1" of the
			' same section.
			UserName = LoadStringFromIni(msPath, "KEYS_STR", "2", "")
		End Get
	End Property
	
	Friend ReadOnly Property Company() As String
		Get
			Company = LoadStringFromIni(msPath, "KEYS_STR", "1", "")
		End Get
	End Property
	
	''' <summary>
	''' Editing flowcharts depends only on the StrategyBuilder check.
	''' </summary>
	Friend Function AuthorizedEditFlowchart() As Boolean
		AuthorizedEditFlowchart = mbAuthorizedStrategyBuilder
	End Function
	
	''' <summary>
	''' True when any one of seven checks passed: StrategyBuilder or any ARM3 or ARM4 variant. The
	''' ARM2 flags do not count. Or on Booleans evaluates every operand, which here means only
	''' reading fields.
	''' </summary>
	Friend Function AuthorizedRunAdvancedStrategies() As Boolean
		AuthorizedRunAdvancedStrategies = mbAuthorizedStrategyBuilder Or mbAuthorizedARM3Stocks Or mbAuthorizedARM3Futures Or mbAuthorizedARM3Funds Or mbAuthorizedARM4Stocks Or mbAuthorizedARM4Futures Or mbAuthorizedARM4Funds
	End Function
	
	Friend Function AuthorizedPatterns() As Boolean
		AuthorizedPatterns = mbAuthorizedPatterns
	End Function
	
	Friend Function AuthorizedCPRM3() As Boolean
		AuthorizedCPRM3 = mbAuthorizedCPRM3
	End Function
	
	Friend Function AuthorizedCPRM4() As Boolean
		AuthorizedCPRM4 = mbAuthorizedCPRM4
	End Function
	
	Friend Function AuthorizedCPRM5() As Boolean
		AuthorizedCPRM5 = mbAuthorizedCPRM5
	End Function
	
	Friend Function AuthorizedAdvancedCycleTrader() As Boolean
		AuthorizedAdvancedCycleTrader = mbAuthorizedAdvancedCycleTrader
	End Function
	Friend Function AuthorizedARM2Stocks() As Boolean
		AuthorizedARM2Stocks = mbAuthorizedARM2Stocks
	End Function
	
	Friend Function AuthorizedARM2Futures() As Boolean
		AuthorizedARM2Futures = mbAuthorizedARM2Futures
	End Function
	
	Friend Function AuthorizedARM2Funds() As Boolean
		AuthorizedARM2Funds = mbAuthorizedARM2Funds
	End Function
	
	Friend Function AuthorizedARM3Stocks() As Boolean
		AuthorizedARM3Stocks = mbAuthorizedARM3Stocks
	End Function
	
	Friend Function AuthorizedARM3Futures() As Boolean
		AuthorizedARM3Futures = mbAuthorizedARM3Futures
	End Function
	
	Friend Function AuthorizedARM3Funds() As Boolean
		AuthorizedARM3Funds = mbAuthorizedARM3Funds
	End Function
	
	Friend Function AuthorizedARM4Stocks() As Boolean
		AuthorizedARM4Stocks = mbAuthorizedARM4Stocks
	End Function
	
	Friend Function AuthorizedARM4Futures() As Boolean
		AuthorizedARM4Futures = mbAuthorizedARM4Futures
	End Function
	
	Friend Function AuthorizedARM4Funds() As Boolean
		AuthorizedARM4Funds = mbAuthorizedARM4Funds
	End Function
	
	''' <summary>
	''' Picks the stocks, funds or futures flag for a symbol type. The flags are read through
	''' goSecurity rather than Me, so the result reflects that object's checks. Mutual funds use the
	''' funds flag. Grain, forex and index futures use the futures flag. Energy futures, options,
	''' unknown and every stock type use the stocks flag. An enum value not listed leaves the result
	''' at its default, False.
	''' </summary>
	Friend Function AuthorizedARM2(ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean
		Select Case nSymbolType
			Case ZenveLor.enuSymbolType.enuStockEquity
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuStockIndex
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuStockEquityETF
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuMutualFundEquity
				AuthorizedARM2 = goSecurity.AuthorizedARM2Funds
			Case ZenveLor.enuSymbolType.enuFutureGrain
				AuthorizedARM2 = goSecurity.AuthorizedARM2Futures
			Case ZenveLor.enuSymbolType.enuFutureForex
				AuthorizedARM2 = goSecurity.AuthorizedARM2Futures
			Case ZenveLor.enuSymbolType.enuFutureIndex
				AuthorizedARM2 = goSecurity.AuthorizedARM2Futures
			Case ZenveLor.enuSymbolType.enuFutureEnergy
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuOptionEquity
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuStockCDX
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.gcenuUnknown
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuStockADR
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
			Case ZenveLor.enuSymbolType.enuStockCurrency
				AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
		End Select
	End Function
	
	''' <summary>
	''' The same mapping as AuthorizedARM2, applied to the ARM3 flags. For example, enuFutureForex
	''' returns AuthorizedARM3Futures, enuFutureEnergy returns AuthorizedARM3Stocks and
	''' enuMutualFundEquity returns AuthorizedARM3Funds.
	''' </summary>
	Friend Function AuthorizedARM3(ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean
		Select Case nSymbolType
			Case ZenveLor.enuSymbolType.enuStockEquity
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuStockIndex
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuStockEquityETF
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuMutualFundEquity
				AuthorizedARM3 = goSecurity.AuthorizedARM3Funds
			Case ZenveLor.enuSymbolType.enuFutureGrain
				AuthorizedARM3 = goSecurity.AuthorizedARM3Futures
			Case ZenveLor.enuSymbolType.enuFutureForex
				AuthorizedARM3 = goSecurity.AuthorizedARM3Futures
			Case ZenveLor.enuSymbolType.enuFutureIndex
				AuthorizedARM3 = goSecurity.AuthorizedARM3Futures
			Case ZenveLor.enuSymbolType.enuFutureEnergy
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuOptionEquity
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuStockCDX
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.gcenuUnknown
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuStockADR
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
			Case ZenveLor.enuSymbolType.enuStockCurrency
				AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
		End Select
	End Function
	
	''' <summary>
	''' The same mapping again, applied to the ARM4 flags and also read through goSecurity. An enum
	''' value outside the listed cases returns False.
	''' </summary>
	Friend Function AuthorizedARM4(ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean
		Select Case nSymbolType
			Case ZenveLor.enuSymbolType.enuStockEquity
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuStockIndex
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuStockEquityETF
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuMutualFundEquity
				AuthorizedARM4 = goSecurity.AuthorizedARM4Funds
			Case ZenveLor.enuSymbolType.enuFutureGrain
				AuthorizedARM4 = goSecurity.AuthorizedARM4Futures
			Case ZenveLor.enuSymbolType.enuFutureForex
				AuthorizedARM4 = goSecurity.AuthorizedARM4Futures
			Case ZenveLor.enuSymbolType.enuFutureIndex
				AuthorizedARM4 = goSecurity.AuthorizedARM4Futures
			Case ZenveLor.enuSymbolType.enuFutureEnergy
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuOptionEquity
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuStockCDX
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.gcenuUnknown
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuStockADR
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
			Case ZenveLor.enuSymbolType.enuStockCurrency
				AuthorizedARM4 = goSecurity.AuthorizedARM4Stocks
		End Select
	End Function
	
	''' <summary>
	''' A futures profile first needs the futures check. After that, the RT and RTCV modes need the
	''' RT check, while None and every other mode pass. Example: a futures profile in RT mode, with
	''' futures authorized but RT not, returns False at the mode test. A non-futures profile in mode
	''' None returns True without consulting any flag.
	''' </summary>
	Friend Function AuthorizedProfile(ByVal nProfileType As ZenveLor.enuProfileType, ByVal nProfileMode As ZenveLor.enuProfileMode) As Boolean
		
		If nProfileType = ZenveLor.enuProfileType.enuProfileTypeFutures Then
			If Not AuthorizedFutures() Then
				AuthorizedProfile = False
				Exit Function
			End If
		End If
		
		' enuProfileModeNone has an empty case, so it reaches True exactly like the modes that are
		' not listed.
		Select Case nProfileMode
			Case ZenveLor.enuProfileMode.enuProfileModeNone
			Case ZenveLor.enuProfileMode.enuProfileModeRT
				If Not AuthorizedRT Then
					AuthorizedProfile = False
					Exit Function
				End If
			Case ZenveLor.enuProfileMode.enuProfileModeRTCV
				If Not AuthorizedRT Then
					AuthorizedProfile = False
					Exit Function
				End If
		End Select
		AuthorizedProfile = True
	End Function
	
	''' <summary>
	''' Besides direct callers, AuthorizedProfile uses this for futures profiles.
	''' </summary>
	Friend Function AuthorizedFutures() As Boolean
		AuthorizedFutures = mbAuthorizedFutures
	End Function
	
	''' <summary>
	''' Besides direct callers, AuthorizedProfile uses this for the RT and RTCV modes.
	''' </summary>
	Friend Function AuthorizedRT() As Boolean
		AuthorizedRT = mbAuthorizedRT
	End Function
	
	Friend Function AuthorizedPRO() As Boolean
		AuthorizedPRO = mbAuthorizedPRO
	End Function
	
	Friend Function AuthorizedGXTrader() As Boolean
		AuthorizedGXTrader = mbAuthorizedGXTrader
	End Function
	
	Friend Function AuthorizedDalveDex() As Boolean
		AuthorizedDalveDex = mbAuthorizedDalveDex
	End Function
	
	Friend Function AuthorizedGroupTrader() As Boolean
		AuthorizedGroupTrader = mbAuthorizedGroupTrader
	End Function
	
	Friend Function AuthorizedGroupTrader3() As Boolean
		AuthorizedGroupTrader3 = mbAuthorizedGroupTrader3
	End Function
	
	Friend Function AuthorizedBrokerage() As Boolean
		AuthorizedBrokerage = mbAuthorizedBrokerage
	End Function
	
	Friend Function AuthorizedFuturesTradeCalculator() As Boolean
		AuthorizedFuturesTradeCalculator = mbAuthorizedFuturesTradeCalculator
	End Function
	
	Friend Function AuthorizedMVX15() As Boolean
		AuthorizedMVX15 = mbAuthorizedMVX15
	End Function
	
	Friend Function AuthorizedTradeScope() As Boolean
		AuthorizedTradeScope = mbAuthorizedTradeScope
	End Function
	
	Friend Function AuthorizedTradeScope2() As Boolean
		AuthorizedTradeScope2 = mbAuthorizedTradeScope2
	End Function
	
	Friend Function AuthorizedTradeOnAdvancedChartTypes() As Boolean
		AuthorizedTradeOnAdvancedChartTypes = mbAuthorizedTradeOnAdvancedChartTypes
	End Function
	
	Friend Function AuthorizedTradeProcessorClient() As Boolean
		AuthorizedTradeProcessorClient = mbAuthorizedTradeProcessorClient
	End Function
	
	Friend Function AuthorizedTradeProcessorServer() As Boolean
		AuthorizedTradeProcessorServer = mbAuthorizedTradeProcessorServer
	End Function
	
	Friend Function AuthorizedEliteTrader() As Boolean
		AuthorizedEliteTrader = mbAuthorizedEliteTrader
	End Function
	
	Friend Function AuthorizedETFTrader() As Boolean
		AuthorizedETFTrader = mbAuthorizedETFrader
	End Function
	
	Friend Function AuthorizedFOLIOfn() As Boolean
		AuthorizedFOLIOfn = mbAuthorizedFOLIOfn
	End Function
	
	Friend Function AuthorizedFulcrum() As Boolean
		AuthorizedFulcrum = mbAuthorizedFulcrum
	End Function
	
	Friend Function AuthorizedFulcrumBlock() As Boolean
		AuthorizedFulcrumBlock = mbAuthorizedFulcrumBlock
	End Function
	''' <summary>
	''' Also the answer AuthorizedSystem gives for the library ID VT_NSP31.
	''' </summary>
	Friend Function AuthorizedNSP31() As Boolean
		AuthorizedNSP31 = mbAuthorizedNSP31
	End Function
	Friend Function AuthorizedNSP33() As Boolean
		AuthorizedNSP33 = mbAuthorizedNSP33
	End Function
	Friend Function AuthorizedNSP35() As Boolean
		AuthorizedNSP35 = mbAuthorizedNSP35
	End Function
	
	Friend Function AuthorizedNSP41() As Boolean
		AuthorizedNSP41 = mbAuthorizedNSP41
	End Function
	
	Friend Function AuthorizedHotStrategyFinder() As Boolean
		AuthorizedHotStrategyFinder = mbAuthorizedHotStrategyFinder
	End Function
	
	Friend Function AuthorizedSeasonality() As Boolean
		AuthorizedSeasonality = mbAuthorizedSeasonality
	End Function
	
	Friend Function AuthorizedSeasonality2() As Boolean
		AuthorizedSeasonality2 = mbAuthorizedSeasonality2
	End Function
	
	Friend Function AuthorizedRTM7() As Boolean
		AuthorizedRTM7 = mbAuthorizedRTM7
	End Function
	
	Friend Function AuthorizedRTX3() As Boolean
		AuthorizedRTX3 = mbAuthorizedRTX3
	End Function
	
	Friend Function AuthorizedXLS19() As Boolean
		AuthorizedXLS19 = mbAuthorizedXLS19
	End Function

	Friend Function AuthorizedStrategyWizard3() As Boolean
		AuthorizedStrategyWizard3 = mbAuthorizedStrategyWizard3
	End Function
	
	Friend Function AuthorizedMoneyZone() As Boolean
		AuthorizedMoneyZone = mbAuthorizedMoneyZone
	End Function
	
	Friend Function AuthorizedMoneyZone2() As Boolean
		AuthorizedMoneyZone2 = mbAuthorizedMoneyZone2
	End Function
	
	Friend Function AuthorizedPrivoTra() As Boolean
		AuthorizedPrivoTra = mbAuthorizedPrivoTra
	End Function
	
	Friend Function AuthorizedTradeEqualizer() As Boolean
		AuthorizedTradeEqualizer = mbAuthorizedTradeEqualizer
	End Function
	
	Friend Function AuthorizedOptionsModule() As Boolean
		AuthorizedOptionsModule = mbAuthorizedOptionsModule
	End Function
	
	Friend Function AuthorizedOptionsModule2() As Boolean
		AuthorizedOptionsModule2 = mbAuthorizedOptionsModule2
	End Function
	
	Friend Function AuthorizedOptionsModule3() As Boolean
		AuthorizedOptionsModule3 = mbAuthorizedOptionsModule3
	End Function
	
	Friend Function AuthorizedOptionsModule4() As Boolean
		AuthorizedOptionsModule4 = mbAuthorizedOptionsModule4
	End Function
	
	Friend Function AuthorizedDalrizaInternal() As Boolean
		AuthorizedDalrizaInternal = mbAuthorizedDalrizaInternal
	End Function
	
	Friend Function AuthorizedDynamicTarget() As Boolean
		AuthorizedDynamicTarget = mbAuthorizedDynamicTarget
	End Function
	
	Friend Function AuthorizedPairTrader() As Boolean
		AuthorizedPairTrader = mbAuthorizedPairTrader
	End Function
	
	Friend Function AuthorizedProfitView() As Boolean
		AuthorizedProfitView = mbAuthorizedProfitView
	End Function
	
	Friend Function AuthorizedRecurring() As Boolean
		AuthorizedRecurring = mbAuthorizedRecurring
	End Function
	
	''' <summary>
	''' Returns the verdict of the AuthorizeXPress event.
	''' </summary>
	Friend Function OTXpress() As Boolean
		OTXpress = mbOTXpress
	End Function
	
	''' <summary>
	''' Answers for one library ID. VT_AMibroker depends only on the three ARM2 flags and ignores
	''' its array slot. VT_NBars passes if its own slot or any ARM3 or ARM4 flag is set. The four
	''' VT_NSP IDs use their NSP flags. VT_NBars and every unmatched ID index mabSystemAuthorized,
	''' so before Initialize, or for an ID past the array's end, those branches throw instead of
	''' returning False.
	''' </summary>
	Friend Function AuthorizedSystem(ByVal nLibraryID As Integer) As Boolean
		If nLibraryID = ZenveLor.VTBaseGlobals.VT_AMibroker Then
			AuthorizedSystem = AuthorizedARM2Stocks Or AuthorizedARM2Futures() Or AuthorizedARM2Funds()
		ElseIf nLibraryID = ZenveLor.VTBaseGlobals.VT_NBars Then
			' Example: if the VT_NBars slot is False but AuthorizedARM4Funds is True, the result
			' is True.
			AuthorizedSystem = mabSystemAuthorized(nLibraryID) Or AuthorizedARM3Stocks() Or AuthorizedARM3Futures() Or AuthorizedARM3Funds() Or AuthorizedARM4Stocks() Or AuthorizedARM4Futures() Or AuthorizedARM4Funds()
		ElseIf nLibraryID = ZenveLor.VTBaseGlobals.VT_NSP31 Then
			AuthorizedSystem = AuthorizedNSP31()
		ElseIf nLibraryID = ZenveLor.VTBaseGlobals.VT_NSP33 Then
			AuthorizedSystem = AuthorizedNSP33()
		ElseIf nLibraryID = ZenveLor.VTBaseGlobals.VT_NSP35 Then
			AuthorizedSystem = AuthorizedNSP35()
		ElseIf nLibraryID = ZenveLor.VTBaseGlobals.VT_NSP41 Then
			AuthorizedSystem = AuthorizedNSP41()
		Else
			' For an ID not matched above that lies within the array but was never checked, this
			' returns False. An ID past the end throws IndexOutOfRangeException until
			' SystemsAuthorization has grown the array to cover it.
			AuthorizedSystem = mabSystemAuthorized(nLibraryID)
		End If
	End Function
End Class
