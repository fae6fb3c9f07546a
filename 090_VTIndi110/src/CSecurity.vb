' Collects licence answers from the host by raising events, each carrying a freshly drawn random
' key and a new descriptor whose Authorized value the handler sets, and keeps each answer in a
' private flag or in an array indexed by library ID. Initialize must run first: it sizes that
' array while asking about a fixed list of library IDs, then asks about every named product in
' turn. SystemsAuthorization later asks about one library ID again, first moving onto the thread
' that owns gfrmThreadSynch. The Authorized functions only read the stored answers, some of them
' combining several flags. CustomerNumber, UserName and Company read the licence file at msPath on
' each access.
Imports ZenveLor
Imports VelnoMex
''' <summary>
''' Gathers licence answers from the host through events and keeps them as flags. The three GUIDs
''' are the COM class, interface and events IDs. Changing any of them changes the identity COM
''' clients bind to. The public events are exposed through the events interface.
''' </summary>
<ComClass("A34AECAF-6195-4D43-83BE-F1F1950D3468", "24110F20-F892-4EA6-BBEF-8EEF636C056A", "96F7D427-DCEA-4944-A99B-DED617130650")> _
Public Class CSecurity

    'local variable(s) to hold property value(s)
    Private msPath As String
    ''' <summary>
    ''' Set from the AuthorizeXPress answer.
    ''' </summary>
    Private mbOTXpress As Boolean

    ''' <summary>
    ''' Each flag below is written by Initialize from the matching Authorize event and read back by
    ''' the same-named Authorized function.
    ''' </summary>
    Private mbAuthorizedFutures As Boolean
    ''' <summary>
    ''' Read by AuthorizedRT and by AuthorizedProfile for the enuRT mode, so this answer affects
    ''' every realtime profile check.
    ''' </summary>
    Private mbAuthorizedRT As Boolean
    Private mbAuthorizedPRO As Boolean
    Private mbAuthorizedGXTrader As Boolean
    Private mbAuthorizedDalveDex As Boolean
    ''' <summary>
    ''' Asked first among the products. It alone decides AuthorizedEditFlowchart and is one of seven
    ''' flags behind AuthorizedRunAdvancedStrategies.
    ''' </summary>
    Private mbAuthorizedStrategyBuilder As Boolean
    ''' <summary>
    ''' Filled from the AuthorizePatternRecognition event, whose name differs from this field's.
    ''' AuthorizedPatterns returns it.
    ''' </summary>
    Private mbAuthorizedPatterns As Boolean
    Private mbAuthorizedCPRM3 As Boolean
    Private mbAuthorizedCPRM4 As Boolean
    Private mbAuthorizedCPRM5 As Boolean
    Private mbAuthorizedAdvancedCycleTrader As Boolean
    ''' <summary>
    ''' The three ARM2 flags are OR-ed together for library ID 199 in AuthorizedSystem, and
    ''' AuthorizedARM2 chooses between them by symbol type.
    ''' </summary>
    Private mbAuthorizedARM2Stocks As Boolean
    Private mbAuthorizedARM2Futures As Boolean
    Private mbAuthorizedARM2Funds As Boolean
    ''' <summary>
    ''' Any one of the six ARM3 and ARM4 flags also grants library ID 208 and advanced strategies,
    ''' so a True here widens those two results.
    ''' </summary>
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
    Private mbAuthorizedETFrader As Boolean
    Private mbAuthorizedFuturesTradeCalculator As Boolean
    Private mbAuthorizedFOLIOfn As Boolean
    Private mbAuthorizedFulcrum As Boolean
    Private mbAuthorizedFulcrumBlock As Boolean
    Private mbAuthorizedHotStrategyFinder As Boolean
    Private mbAuthorizedMoneyZone As Boolean
    Private mbAuthorizedMoneyZone2 As Boolean
    Private mbAuthorizedDalrizaInternal As Boolean
    ''' <summary>
    ''' The four NSP flags are written twice during one Initialize: first while library IDs 215,
    ''' 220, 225 and 230 are asked about, and again near the end. Only the later answer is kept, and
    ''' AuthorizedSystem returns these flags for those IDs.
    ''' </summary>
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
    ''' <summary>
    ''' Asked last in Initialize, so if any earlier handler throws, this flag keeps whatever it held
    ''' before the call.
    ''' </summary>
    Private mbAuthorizedRecurring As Boolean
    Private mbAuthorizedRTM7 As Boolean
    Private mbAuthorizedRTX3 As Boolean
    Private mbAuthorizedSeasonality As Boolean
    Private mbAuthorizedSeasonality2 As Boolean
    Private mbAuthorizedStrategyWizard3 As Boolean
    ''' <summary>
    ''' Filled from AuthorizeTradeAdvancedChartTypes. The event name drops the On that this field
    ''' and its getter carry.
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
    ''' Indexed directly by library ID. Slot 0 is the master system and is always True after
    ''' Initialize. The length is the highest requested ID + 1, which is 269 after Initialize.
    ''' </summary>
    Private mabSystemAuthorized() As Boolean
    ''' <summary>
    ''' Set to True only at the very end of Initialize.
    ''' </summary>
    Private mbInitialized As Boolean

    ''' <summary>
    ''' Shared by all instances; every key byte in this class comes from here.
    ''' </summary>
    Private Shared ReadOnly moKeyRandom As New System.Security.Cryptography.RNGCryptoServiceProvider()

    ''' <summary>
    ''' Matches the signature of SystemsAuthorization so it can be passed to Invoke.
    ''' </summary>
    Private Delegate Sub DelegateSystemsAuthorization(ByVal oLibrary As CLibraryBase, ByVal nLibraryID As Integer, ByVal sSysFile As String)
    ''' <summary>
    ''' Raised only by SystemsAuthorization, on the thread that owns gfrmThreadSynch. sName is the
    ''' library's Name, or "Unknown" when no library object was passed.
    ''' </summary>
    Public Event UpdateSystemsAuthorization(ByVal nLibraryID As Integer, ByVal sSysFile As String, ByVal sName As String)
    ''' <summary>
    ''' nClassID carries the library ID. Handlers must set oSecurityDescriptor.Authorized before
    ''' returning, because it is read as soon as the event returns. abKey is ByRef and may be
    ''' replaced.
    ''' </summary>
    Public Event AuthorizeSystem(ByRef abKey() As Byte, ByVal nClassID As Integer, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ''' <summary>
    ''' Each product event below follows the same pattern: a fresh key and descriptor, one
    ''' synchronous raise, and Authorized copied into the matching field.
    ''' </summary>
    Public Event AuthorizeAdvancedCycleTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ''' <summary>
    ''' Each ARM level has separate requests for Stocks, Futures and Funds. AuthorizedARM2,
    ''' AuthorizedARM3 and AuthorizedARM4 decide by symbol type which of the three a caller gets.
    ''' </summary>
    Public Event AuthorizeARM2Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM4Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM4Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM4Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeBrokerage(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeCPRM3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeCPRM4(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeCPRM5(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeDynamicTarget(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeEliteTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeETFTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFOLIOfn(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFulcrum(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFulcrumBlock(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ''' <summary>
    ''' The Futures and RT answers are the only ones AuthorizedProfile consults.
    ''' </summary>
    Public Event AuthorizeFutures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFuturesTradeCalculator(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeGroupTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeGroupTrader3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeGXTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeDalveDex(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeHotStrategyFinder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeMoneyZone(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeMoneyZone2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeDalrizaInternal(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ''' <summary>
    ''' Each NSP event may be raised more than once: during the library sweep, again near the end of
    ''' Initialize, and whenever SystemsAuthorization handles 215, 220, 225 or 230. Only the answer
    ''' from the most recent raise is kept.
    ''' </summary>
    Public Event AuthorizeNSP31(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP33(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP35(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP41(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePrivoTra(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeEqualizer(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeOptionsModule(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeOptionsModule2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeOptionsModule3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeOptionsModule4(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePairTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePatternRecognition(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePRO(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeProfitView(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeRecurring(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeRT(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeRTM7(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeRTX3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeSeasonality(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeSeasonality2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeStrategyBuilder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeStrategyWizard3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeAdvancedChartTypes(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeScope(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeScope2(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeProcessorClient(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeProcessorServer(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeTradeThrottle(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeMVX15(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeXPress(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeXLS19(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)

    ''' <summary>
    ''' Runs every licence request once, in a fixed order, on the calling thread. Each request gets
    ''' its own freshly drawn 128-byte key and a new descriptor. A handler that throws ends the
    ''' sweep there. Flags not yet reached keep their previous values, and mbInitialized stays
    ''' False.
    ''' </summary>
    Public Sub Initialize()

        ' Reused for every product request in this method and refilled in place before each one.
        ' The library-ID and NSP requests use arrays of their own instead.
        Dim abKey(127) As Byte
        Dim i As Integer
        ' Given a new instance for every request, so the Authorized value read after one event
        ' cannot carry over from the request before it.
        Dim oSecurityDescriptor As CSecurityDescriptor

        ' Must come before the first InitializeSystem, which reads the array's Length and would
        ' throw on Nothing. Slot 0 is set directly and never requested from the host.
        ReDim mabSystemAuthorized(0)
        mabSystemAuthorized(0) = True   'Master System
        ' 216, 261 to 265 and 267 are not requested here, so their slots stay False unless
        ' SystemsAuthorization asks for them.
        InitializeSystem(200)
        ' How the array grows: with one slot, 200 extends it to 201 slots, 201 then adds exactly
        ' one, and so on while IDs stay consecutive. The order of these calls is also the order in
        ' which AuthorizeSystem handlers see the IDs.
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
        ' Runs the AuthorizeSystem request for 215 and then, from inside InitializeSystem, the
        ' AuthorizeNSP31 request. The NSP handler therefore sees its first request here, before
        ' any product event.
        InitializeSystem(215)
        ' 217 follows 215, so this call extends the array by two slots at once. 216 comes into
        ' existence False and is never requested in this sweep.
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
        ' InitializeSystem for 215, 220, 225 and 230 also runs the matching NSP request.
        InitializeSystem(230) 'NSP41
        ' IDs 231 to 260 follow one another without gaps, so each of these calls adds a single
        ' slot before writing it.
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
        ' After 260 the next ID is 266, so this call adds six slots, 261 to 266, and 261 to 265
        ' stay False.
        InitializeSystem(266)
        ' The largest ID requested at startup. It sets the array's upper bound to 268 and creates
        ' 267 as False on the way.
        InitializeSystem(268)

        ' abKey is passed ByRef, so a handler may hand back a different array. Each refill then
        ' writes into whatever array abKey holds, at that array's length.
        For i = 0 To abKey.Length - 1
            ' If a handler handed back Nothing, abKey.Length would throw before any refill. If it
            ' handed back an empty array, the loop would run zero times and the next descriptor
            ' would be built from that empty array.
            abKey(i) = RandomKeyByte()
        Next

        ' Built from the same key that goes out with the event.
        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        ' Raised synchronously on the calling thread, so every attached handler runs before the
        ' next line reads Authorized.
        RaiseEvent AuthorizeStrategyBuilder(abKey, oSecurityDescriptor)
        ' Read right after the event returns. With no handler attached, the value is whatever the
        ' descriptor holds by default.
        mbAuthorizedStrategyBuilder = oSecurityDescriptor.Authorized

        ' Every product block from here down repeats the same steps in the same order: refill the
        ' key, build a descriptor from it, raise one event, and copy Authorized into one field.
        ' Moving a block only changes when its handler runs relative to the others.
        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizePatternRecognition(abKey, oSecurityDescriptor)
        mbAuthorizedPatterns = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeCPRM3(abKey, oSecurityDescriptor)
        mbAuthorizedCPRM3 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeCPRM4(abKey, oSecurityDescriptor)
        mbAuthorizedCPRM4 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeCPRM5(abKey, oSecurityDescriptor)
        mbAuthorizedCPRM5 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeAdvancedCycleTrader(abKey, oSecurityDescriptor)
        mbAuthorizedAdvancedCycleTrader = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        ' The nine ARM requests run back to back by level, 2 then 3 then 4. Each level asks
        ' Stocks, Futures and Funds in that order.
        RaiseEvent AuthorizeARM2Stocks(abKey, oSecurityDescriptor)
        mbAuthorizedARM2Stocks = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM2Futures(abKey, oSecurityDescriptor)
        mbAuthorizedARM2Futures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM2Funds(abKey, oSecurityDescriptor)
        mbAuthorizedARM2Funds = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM3Stocks(abKey, oSecurityDescriptor)
        mbAuthorizedARM3Stocks = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM3Futures(abKey, oSecurityDescriptor)
        mbAuthorizedARM3Futures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM3Funds(abKey, oSecurityDescriptor)
        mbAuthorizedARM3Funds = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM4Stocks(abKey, oSecurityDescriptor)
        mbAuthorizedARM4Stocks = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM4Futures(abKey, oSecurityDescriptor)
        mbAuthorizedARM4Futures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM4Funds(abKey, oSecurityDescriptor)
        mbAuthorizedARM4Funds = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        ' XPress is asked between the ARM requests and Futures. Its answer is the only one kept in
        ' a field without the mbAuthorized prefix.
        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeXPress(abKey, oSecurityDescriptor)
        ' The XPress answer is stored as mbOTXpress and exposed through OTXpress.
        mbOTXpress = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        ' Futures and RT are asked one after the other. AuthorizedProfile combines them, so both
        ' answers matter for a Futures profile in enuRT mode.
        RaiseEvent AuthorizeFutures(abKey, oSecurityDescriptor)
        mbAuthorizedFutures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeRT(abKey, oSecurityDescriptor)
        mbAuthorizedRT = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizePRO(abKey, oSecurityDescriptor)
        mbAuthorizedPRO = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeGXTrader(abKey, oSecurityDescriptor)
        mbAuthorizedGXTrader = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeDalveDex(abKey, oSecurityDescriptor)
        mbAuthorizedDalveDex = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeGroupTrader(abKey, oSecurityDescriptor)
        mbAuthorizedGroupTrader = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeGroupTrader3(abKey, oSecurityDescriptor)
        mbAuthorizedGroupTrader3 = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeBrokerage(abKey, oSecurityDescriptor)
        mbAuthorizedBrokerage = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFuturesTradeCalculator(abKey, oSecurityDescriptor)
        mbAuthorizedFuturesTradeCalculator = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeScope(abKey, oSecurityDescriptor)
        mbAuthorizedTradeScope = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeScope2(abKey, oSecurityDescriptor)
        mbAuthorizedTradeScope2 = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeAdvancedChartTypes(abKey, oSecurityDescriptor)
        ' The event name lacks On while the field keeps it. Both names refer to this one request.
        mbAuthorizedTradeOnAdvancedChartTypes = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeProcessorClient(abKey, oSecurityDescriptor)
        mbAuthorizedTradeProcessorClient = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeProcessorServer(abKey, oSecurityDescriptor)
        mbAuthorizedTradeProcessorServer = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeEliteTrader(abKey, oSecurityDescriptor)
        mbAuthorizedEliteTrader = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeETFTrader(abKey, oSecurityDescriptor)
        ' Stored in mbAuthorizedETFrader and read back by AuthorizedETFTrader.
        mbAuthorizedETFrader = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFOLIOfn(abKey, oSecurityDescriptor)
        mbAuthorizedFOLIOfn = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFulcrum(abKey, oSecurityDescriptor)
        mbAuthorizedFulcrum = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFulcrumBlock(abKey, oSecurityDescriptor)
        ' FulcrumBlock is the last request before the NSP calls. If its handler throws, the four
        ' NSP flags keep the answers given during the library sweep.
        mbAuthorizedFulcrumBlock = oSecurityDescriptor.Authorized

        ' The NSP flags were already set while InitializeSystem handled 215, 220, 225 and 230.
        ' These second requests overwrite those answers.
        InitializeNSP31()
        InitializeNSP33()
        InitializeNSP35()
        InitializeNSP41()

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        ' Reached only after all four NSP handlers have returned normally.
        RaiseEvent AuthorizeHotStrategyFinder(abKey, oSecurityDescriptor)
        mbAuthorizedHotStrategyFinder = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeSeasonality(abKey, oSecurityDescriptor)
        mbAuthorizedSeasonality = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeMoneyZone(abKey, oSecurityDescriptor)
        mbAuthorizedMoneyZone = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeMoneyZone2(abKey, oSecurityDescriptor)
        mbAuthorizedMoneyZone2 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizePrivoTra(abKey, oSecurityDescriptor)
        mbAuthorizedPrivoTra = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeEqualizer(abKey, oSecurityDescriptor)
        mbAuthorizedTradeEqualizer = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeOptionsModule(abKey, oSecurityDescriptor)
        mbAuthorizedOptionsModule = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeOptionsModule2(abKey, oSecurityDescriptor)
        mbAuthorizedOptionsModule2 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeOptionsModule3(abKey, oSecurityDescriptor)
        mbAuthorizedOptionsModule3 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeOptionsModule4(abKey, oSecurityDescriptor)
        mbAuthorizedOptionsModule4 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeDalrizaInternal(abKey, oSecurityDescriptor)
        mbAuthorizedDalrizaInternal = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizePairTrader(abKey, oSecurityDescriptor)
        mbAuthorizedPairTrader = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeDynamicTarget(abKey, oSecurityDescriptor)
        mbAuthorizedDynamicTarget = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeProfitView(abKey, oSecurityDescriptor)
        mbAuthorizedProfitView = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeRTM7(abKey, oSecurityDescriptor)
        mbAuthorizedRTM7 = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeRTX3(abKey, oSecurityDescriptor)
        mbAuthorizedRTX3 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeSeasonality2(abKey, oSecurityDescriptor)
        mbAuthorizedSeasonality2 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeStrategyWizard3(abKey, oSecurityDescriptor)
        mbAuthorizedStrategyWizard3 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeTradeThrottle(abKey, oSecurityDescriptor)
        mbAuthorizedTradeThrottle = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeMVX15(abKey, oSecurityDescriptor)
        mbAuthorizedMVX15 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeXLS19(abKey, oSecurityDescriptor)
        mbAuthorizedXLS19 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeRecurring(abKey, oSecurityDescriptor)
        ' Recurring is the last product asked, and its answer is stored just before mbInitialized
        ' is set.
        mbAuthorizedRecurring = oSecurityDescriptor.Authorized

        ' Set only when every request above has returned.
        mbInitialized = True

    End Sub

    ''' <summary>
    ''' Takes one byte per call from the shared cryptographic generator, so a 128-byte key takes 128
    ''' calls.
    ''' </summary>
    Private Shared Function RandomKeyByte() As Byte
        ' A one-element buffer is created on each call, so nothing is kept between calls.
        Dim abByte(0) As Byte
        ' Draws from the Shared generator, so every instance and every request in this class uses
        ' the same object.
        moKeyRandom.GetBytes(abByte)
        ' Any value from 0 to 255 can come back.
        Return abByte(0)
    End Function

    ''' <summary>
    ''' Called from both Initialize and InitializeSystem(215). The three methods below follow the
    ''' same pattern for 220, 225 and 230.
    ''' </summary>
    Private Sub InitializeNSP31()

        ' A separate 128-byte array, so this request never touches the abKey that Initialize
        ' cycles through, whichever method called it.
        Dim abKey(127) As Byte
        Dim i As Integer
        Dim oSecurityDescriptor As CSecurityDescriptor

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        ' The handler's answer must be in Authorized when the raise returns. A later change to the
        ' descriptor is not seen until this method runs again.
        RaiseEvent AuthorizeNSP31(abKey, oSecurityDescriptor)
        mbAuthorizedNSP31 = oSecurityDescriptor.Authorized

    End Sub

    ''' <summary>
    ''' Runs for ID 220 inside InitializeSystem and again from Initialize. The second answer
    ''' overwrites mbAuthorizedNSP33.
    ''' </summary>
    Private Sub InitializeNSP33()

        Dim abKey(127) As Byte
        Dim i As Integer
        Dim oSecurityDescriptor As CSecurityDescriptor

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeNSP33(abKey, oSecurityDescriptor)
        mbAuthorizedNSP33 = oSecurityDescriptor.Authorized

    End Sub

    ''' <summary>
    ''' Runs for ID 225 inside InitializeSystem and again from Initialize. The later answer is what
    ''' AuthorizedNSP35 and AuthorizedSystem(225) return.
    ''' </summary>
    Private Sub InitializeNSP35()

        Dim abKey(127) As Byte
        Dim i As Integer
        Dim oSecurityDescriptor As CSecurityDescriptor

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeNSP35(abKey, oSecurityDescriptor)
        mbAuthorizedNSP35 = oSecurityDescriptor.Authorized

    End Sub

    ''' <summary>
    ''' Runs for ID 230 inside InitializeSystem, again from Initialize, and after startup whenever
    ''' SystemsAuthorization is called with 230.
    ''' </summary>
    Private Sub InitializeNSP41()

        Dim abKey(127) As Byte
        Dim i As Integer
        Dim oSecurityDescriptor As CSecurityDescriptor

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeNSP41(abKey, oSecurityDescriptor)
        mbAuthorizedNSP41 = oSecurityDescriptor.Authorized

    End Sub

    ''' <summary>
    ''' Entry point for a library whose system file changed after startup. The work is marshalled
    ''' onto the thread that owns gfrmThreadSynch, so event handlers always run on that thread.
    ''' Invoke blocks the caller until the nested call has finished.
    ''' </summary>
    Public Sub SystemsAuthorization(ByVal oLibrary As CLibraryBase, ByVal nLibraryID As Integer, ByVal sSysFile As String)

        ' Assigned only on the branch that runs on the owning thread. The marshalled branch leaves
        ' it unset.
        Dim sName As String

        ' True when this call comes from a thread other than the one that owns gfrmThreadSynch.
        ' The method then calls itself there through the delegate. That nested call sees False and
        ' takes the Else branch, so the events are not raised from the calling thread.
        If gfrmThreadSynch.InvokeRequired Then
            ' The argument array must list library, ID and file name in the delegate's parameter
            ' order, with matching types.
            gfrmThreadSynch.Invoke(New DelegateSystemsAuthorization(AddressOf SystemsAuthorization), New Object() {oLibrary, nLibraryID, sSysFile})
        Else
            ' A missing library object is still reported, under the name "Unknown", and the ID is
            ' re-requested either way.
            If oLibrary Is Nothing Then sName = "Unknown" Else sName = oLibrary.Name
            ' Raised before the re-request, so handlers can take in the new file name before
            ' AuthorizeSystem asks about the same ID.
            RaiseEvent UpdateSystemsAuthorization(nLibraryID, sSysFile, sName)

            ' Takes the same path as startup. For example, ID 300 after Initialize grows the array
            ' from 269 to 301 slots, leaving 269 to 299 False, then asks about 300. Passing 215,
            ' 220, 225 or 230 also raises the matching NSP event again.
            InitializeSystem(nLibraryID)
        End If
    End Sub

    ''' <summary>
    ''' Asks the host about one library ID and stores the answer at that index. The array only grows
    ''' here: an ID at or past its length extends it to ID + 1 entries, and every slot skipped over
    ''' stays False. For example, length 1 and ID 200 gives 201 slots, with 1 to 199 False. A
    ''' negative ID throws IndexOutOfRangeException.
    ''' </summary>
    Private Sub InitializeSystem(ByVal nLibraryID As Integer)
        ' Local to this call, so each library request has its own key array, apart from the one
        ' Initialize reuses for products.
        Dim abKey(127) As Byte
        Dim i As Integer
        Dim oSecurityDescriptor As CSecurityDescriptor

        ' For example, length 216 and ID 217 redims to upper bound 217, giving 218 slots. ID 203
        ' with length 204 changes nothing, and only slot 203 is rewritten. The array never
        ' shrinks, even for an ID far below the top.
        If nLibraryID >= mabSystemAuthorized.Length Then
            ' Preserve keeps slot 0 and every earlier answer where it was while adding the new
            ' False slots.
            ReDim Preserve mabSystemAuthorized(nLibraryID)
        End If

        For i = 0 To abKey.Length - 1
            abKey(i) = RandomKeyByte()
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        ' The event is raised synchronously, so the descriptor must be decided by the time
        ' handlers return. Authorized is read once and not asked again until the next request for
        ' this ID.
        RaiseEvent AuthorizeSystem(abKey, nLibraryID, oSecurityDescriptor)
        ' Overwrites any earlier answer for this ID. For 215, 220, 225 and 230 the slot is
        ' written, but AuthorizedSystem reads the NSP flags for those IDs instead.
        mabSystemAuthorized(nLibraryID) = oSecurityDescriptor.Authorized

        ' These four IDs also run their own product request. AuthorizedSystem answers them from
        ' those flags, not from the array slot written above.
        If nLibraryID = 215 Then InitializeNSP31()   'NSP31
        If nLibraryID = 220 Then InitializeNSP33()   'NSP33
        If nLibraryID = 225 Then InitializeNSP35()   'NSP35
        If nLibraryID = 230 Then InitializeNSP41()   'NSP41

    End Sub

    ''' <summary>
    ''' Read from the licence file on every access and never cached. Uses section KEYS_LNG, key "1".
    ''' A missing entry gives "0" and so returns 0.
    ''' </summary>
    Public ReadOnly Property CustomerNumber() As Integer
        Get
            Dim sValue As String
            ' msPath is passed unchanged on every read, so a change to the file shows up at the
            ' next access of this property.
            sValue = CIni.LoadStringFromIni(msPath, "KEYS_LNG", "1", "0")
            ' IsNumeric lets through text that CInt rounds or cannot fit. "12.5" becomes 12 and
            ' "13.5" becomes 14 by banker's rounding. "3000000000" throws OverflowException.
            If IsNumeric(sValue) = True Then
                Return CInt(sValue)
            Else
                ' Reached for text IsNumeric rejects, such as letters or an empty entry.
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses section KEYS_STR, key "2", read fresh each time. Returns an empty string when the entry
    ''' is missing.
    ''' </summary>
    Public ReadOnly Property UserName() As String
        Get
            UserName = CIni.LoadStringFromIni(msPath, "KEYS_STR", "2", "")
        End Get
    End Property

    ''' <summary>
    ''' Uses key "1" in the same KEYS_STR section as UserName. Returns an empty string when the
    ''' entry is missing.
    ''' </summary>
    Public ReadOnly Property Company() As String
        Get
            ' Shares section KEYS_STR with UserName. CustomerNumber uses the same key "1" but
            ' under KEYS_LNG, so only the section tells the two apart.
            Company = CIni.LoadStringFromIni(msPath, "KEYS_STR", "1", "")
        End Get
    End Property

    ''' <summary>
    ''' Flowchart editing depends only on the StrategyBuilder answer.
    ''' </summary>
    Public Function AuthorizedEditFlowchart() As Boolean
        AuthorizedEditFlowchart = mbAuthorizedStrategyBuilder
    End Function

    ''' <summary>
    ''' Uses Or, not OrElse, so all seven flags are read on every call and one True is enough. For
    ''' example, StrategyBuilder False with only ARM4Funds True gives True.
    ''' </summary>
    Public Function AuthorizedRunAdvancedStrategies() As Boolean
        ' Any ARM3 or ARM4 licence, for any symbol class, also opens advanced strategies.
        AuthorizedRunAdvancedStrategies = mbAuthorizedStrategyBuilder Or mbAuthorizedARM3Stocks Or mbAuthorizedARM3Futures Or mbAuthorizedARM3Funds Or mbAuthorizedARM4Stocks Or mbAuthorizedARM4Futures Or mbAuthorizedARM4Funds
    End Function

    Public Function AuthorizedPatterns() As Boolean
        AuthorizedPatterns = mbAuthorizedPatterns
    End Function

    Public Function AuthorizedCPRM3() As Boolean
        AuthorizedCPRM3 = mbAuthorizedCPRM3
    End Function

    Public Function AuthorizedCPRM4() As Boolean
        AuthorizedCPRM4 = mbAuthorizedCPRM4
    End Function

    Public Function AuthorizedCPRM5() As Boolean
        AuthorizedCPRM5 = mbAuthorizedCPRM5
    End Function

    Public Function AuthorizedAdvancedCycleTrader() As Boolean
        AuthorizedAdvancedCycleTrader = mbAuthorizedAdvancedCycleTrader
    End Function

    ''' <summary>
    ''' This getter and the two after it are what AuthorizedARM2 reaches through goSecurity and what
    ''' AuthorizedSystem ORs together for ID 199.
    ''' </summary>
    Public Function AuthorizedARM2Stocks() As Boolean
        AuthorizedARM2Stocks = mbAuthorizedARM2Stocks
    End Function

    Public Function AuthorizedARM2Futures() As Boolean
        AuthorizedARM2Futures = mbAuthorizedARM2Futures
    End Function

    Public Function AuthorizedARM2Funds() As Boolean
        AuthorizedARM2Funds = mbAuthorizedARM2Funds
    End Function

    Public Function AuthorizedARM3Stocks() As Boolean
        AuthorizedARM3Stocks = mbAuthorizedARM3Stocks
    End Function

    Public Function AuthorizedARM3Futures() As Boolean
        AuthorizedARM3Futures = mbAuthorizedARM3Futures
    End Function

    Public Function AuthorizedARM3Funds() As Boolean
        AuthorizedARM3Funds = mbAuthorizedARM3Funds
    End Function

    Public Function AuthorizedARM4Stocks() As Boolean
        AuthorizedARM4Stocks = mbAuthorizedARM4Stocks
    End Function

    Public Function AuthorizedARM4Futures() As Boolean
        AuthorizedARM4Futures = mbAuthorizedARM4Futures
    End Function

    Public Function AuthorizedARM4Funds() As Boolean
        AuthorizedARM4Funds = mbAuthorizedARM4Funds
    End Function

    ''' <summary>
    ''' Maps the symbol type to an ARM2 licence. Fund maps to Funds; Future, Combination and
    ''' FutureSpot map to Futures; every other listed type, Unknown included, maps to Stocks. A
    ''' value not listed returns False. Reads goSecurity rather than Me, so the result comes from
    ''' that instance whichever object this is called on.
    ''' </summary>
    Public Function AuthorizedARM2(ByVal nSymbolType As enuSymbolType) As Boolean
        ' For example, enuSymbolTypeCommodity reaches a Futures case and returns
        ' goSecurity.AuthorizedARM2Futures, while enuSymbolTypeOption returns
        ' goSecurity.AuthorizedARM2Stocks.
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                Return goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.enuSymbolTypeOption
                Return goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.enuSymbolTypeIndex
                Return goSecurity.AuthorizedARM2Stocks
            ' Fund is the only type answered from a Funds flag.
            Case enuSymbolType.enuSymbolTypeFund
                Return goSecurity.AuthorizedARM2Funds
            ' Future, FutureSpread and Commodity are the three types answered from the Futures
            ' flag.
            Case enuSymbolType.enuSymbolTypeFuture
                Return goSecurity.AuthorizedARM2Futures
            Case enuSymbolType.enuSymbolTypeFutureSpread
                Return goSecurity.AuthorizedARM2Futures
            Case enuSymbolType.enuSymbolTypeCommodity
                Return goSecurity.AuthorizedARM2Futures
            Case enuSymbolType.enuSymbolTypeForex
                Return goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.enuSymbolTypeComposite
                Return goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.enuSymbolTypeGroup
                Return goSecurity.AuthorizedARM2Stocks
            ' enuSymbolTypeInvalid is not refused. It is answered from the Stocks flag like an
            ' ordinary stock.
            Case enuSymbolType.enuSymbolTypeInvalid
                Return goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.enuSymbolTypeOptionableEquity
                Return goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.enuSymbolTypeStockSpread
                Return goSecurity.AuthorizedARM2Stocks
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as AuthorizedARM2, applied to the ARM3 flags.
    ''' </summary>
    Public Function AuthorizedARM3(ByVal nSymbolType As enuSymbolType) As Boolean
        ' Goes through goSecurity like AuthorizedARM2, so calling it on another CSecurity instance
        ' still returns goSecurity's ARM3 answers.
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeOption
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeIndex
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeFund
                Return goSecurity.AuthorizedARM3Funds
            Case enuSymbolType.enuSymbolTypeFuture
                Return goSecurity.AuthorizedARM3Futures
            Case enuSymbolType.enuSymbolTypeFutureSpread
                Return goSecurity.AuthorizedARM3Futures
            Case enuSymbolType.enuSymbolTypeCommodity
                Return goSecurity.AuthorizedARM3Futures
            Case enuSymbolType.enuSymbolTypeForex
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeComposite
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeGroup
                Return goSecurity.AuthorizedARM3Stocks
            ' Invalid again falls back to the Stocks flag.
            Case enuSymbolType.enuSymbolTypeInvalid
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeOptionableEquity
                Return goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.enuSymbolTypeStockSpread
                Return goSecurity.AuthorizedARM3Stocks
        End Select
    End Function

    ''' <summary>
    ''' Same mapping again, applied to the ARM4 flags.
    ''' </summary>
    Public Function AuthorizedARM4(ByVal nSymbolType As enuSymbolType) As Boolean
        ' For example, enuSymbolTypeFutureSpread returns goSecurity.AuthorizedARM4Futures and
        ' enuSymbolTypeForex returns goSecurity.AuthorizedARM4Stocks.
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeOption
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeIndex
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeFund
                Return goSecurity.AuthorizedARM4Funds
            Case enuSymbolType.enuSymbolTypeFuture
                Return goSecurity.AuthorizedARM4Futures
            Case enuSymbolType.enuSymbolTypeFutureSpread
                Return goSecurity.AuthorizedARM4Futures
            Case enuSymbolType.enuSymbolTypeCommodity
                Return goSecurity.AuthorizedARM4Futures
            Case enuSymbolType.enuSymbolTypeForex
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeComposite
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeGroup
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeInvalid
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeOptionableEquity
                Return goSecurity.AuthorizedARM4Stocks
            Case enuSymbolType.enuSymbolTypeStockSpread
                Return goSecurity.AuthorizedARM4Stocks
        End Select
    End Function

    ''' <summary>
    ''' Futures profiles need the Futures licence. RealtimeDatafeed and Tradestation modes need RT.
    ''' Both conditions apply together, so a Futures profile on a realtime feed needs both licences.
    ''' </summary>
    Public Function AuthorizedProfile(ByVal nProfileType As enuProfileType, ByVal nProfileMode As enuProfileMode) As Boolean
        ' Checked first, so a Futures profile without the Futures licence returns False before the
        ' mode is looked at.
        If nProfileType = enuProfileType.enuFutures Then
            ' Calls the getter on Me, so this function reads this instance's flags, unlike the ARM
            ' functions that go through goSecurity.
            If Me.AuthorizedFutures = False Then
                Return False
            End If
        End If
        Select Case nProfileMode
            ' None adds no condition and falls through to True, as does any mode not listed.
            Case enuProfileMode.enuEOD
            ' For example, enuFutures with enuRT needs both the Futures and RT answers to be True.
            ' Any other profile type with enuRT needs only RT.
            Case enuProfileMode.enuRT
                If Me.AuthorizedRT = False Then
                    Return False
                End If
            Case enuProfileMode.enuRT
                If Me.AuthorizedRT = False Then
                    Return False
                End If
        End Select
        ' Reached when no check failed. A profile that is not enuFutures, in enuEOD mode, always
        ' gets True whatever the flags hold.
        Return True
    End Function

    ''' <summary>
    ''' Read by AuthorizedProfile for every enuFutures profile.
    ''' </summary>
    Public Function AuthorizedFutures() As Boolean
        AuthorizedFutures = mbAuthorizedFutures
    End Function

    ''' <summary>
    ''' Read by AuthorizedProfile for every enuRT profile.
    ''' </summary>
    Public Function AuthorizedRT() As Boolean
        AuthorizedRT = mbAuthorizedRT
    End Function

    Public Function AuthorizedPRO() As Boolean
        AuthorizedPRO = mbAuthorizedPRO
    End Function

    Public Function AuthorizedGXTrader() As Boolean
        AuthorizedGXTrader = mbAuthorizedGXTrader
    End Function

    Public Function AuthorizedDalveDex() As Boolean
        AuthorizedDalveDex = mbAuthorizedDalveDex
    End Function

    Public Function AuthorizedGroupTrader() As Boolean
        AuthorizedGroupTrader = mbAuthorizedGroupTrader
    End Function

    Public Function AuthorizedGroupTrader3() As Boolean
        AuthorizedGroupTrader3 = mbAuthorizedGroupTrader3
    End Function

    Public Function AuthorizedBrokerage() As Boolean
        AuthorizedBrokerage = mbAuthorizedBrokerage
    End Function

    Public Function AuthorizedFuturesTradeCalculator() As Boolean
        AuthorizedFuturesTradeCalculator = mbAuthorizedFuturesTradeCalculator
    End Function

    Public Function AuthorizedMVX15() As Boolean
        AuthorizedMVX15 = mbAuthorizedMVX15
    End Function

    Public Function AuthorizedTradeScope() As Boolean
        AuthorizedTradeScope = mbAuthorizedTradeScope
    End Function

    Public Function AuthorizedTradeScope2() As Boolean
        AuthorizedTradeScope2 = mbAuthorizedTradeScope2
    End Function

    Public Function AuthorizedTradeOnAdvancedChartTypes() As Boolean
        AuthorizedTradeOnAdvancedChartTypes = mbAuthorizedTradeOnAdvancedChartTypes
    End Function

    Public Function AuthorizedTradeProcessorClient() As Boolean
        Return mbAuthorizedTradeProcessorClient
    End Function

    Public Function AuthorizedTradeProcessorServer() As Boolean
        Return mbAuthorizedTradeProcessorServer
    End Function

    Public Function AuthorizedEliteTrader() As Boolean
        AuthorizedEliteTrader = mbAuthorizedEliteTrader
    End Function

    Public Function AuthorizedETFTrader() As Boolean
        AuthorizedETFTrader = mbAuthorizedETFrader
    End Function

    Public Function AuthorizedFOLIOfn() As Boolean
        Return mbAuthorizedFOLIOfn
    End Function

    Public Function AuthorizedFulcrum() As Boolean
        Return mbAuthorizedFulcrum
    End Function

    Public Function AuthorizedFulcrumBlock() As Boolean
        Return mbAuthorizedFulcrumBlock
    End Function

    ''' <summary>
    ''' AuthorizedSystem returns this for library ID 215.
    ''' </summary>
    Public Function AuthorizedNSP31() As Boolean
        Return mbAuthorizedNSP31
    End Function

    ''' <summary>
    ''' AuthorizedSystem returns this for library ID 220.
    ''' </summary>
    Public Function AuthorizedNSP33() As Boolean
        Return mbAuthorizedNSP33
    End Function

    ''' <summary>
    ''' AuthorizedSystem returns this for library ID 225.
    ''' </summary>
    Public Function AuthorizedNSP35() As Boolean
        Return mbAuthorizedNSP35
    End Function

    ''' <summary>
    ''' AuthorizedSystem returns this for library ID 230.
    ''' </summary>
    Public Function AuthorizedNSP41() As Boolean
        Return mbAuthorizedNSP41
    End Function

    Public Function AuthorizedHotStrategyFinder() As Boolean
        Return mbAuthorizedHotStrategyFinder
    End Function

    Public Function AuthorizedSeasonality() As Boolean
        Return mbAuthorizedSeasonality
    End Function

    Public Function AuthorizedSeasonality2() As Boolean
        Return mbAuthorizedSeasonality2
    End Function

    Public Function AuthorizedRTM7() As Boolean
        Return mbAuthorizedRTM7
    End Function

    Public Function AuthorizedRTX3() As Boolean
        Return mbAuthorizedRTX3
    End Function

    Public Function AuthorizedXLS19() As Boolean
        Return mbAuthorizedXLS19
    End Function

    Public Function AuthorizedStrategyWizard3() As Boolean
        Return mbAuthorizedStrategyWizard3
    End Function

    Public Function AuthorizedMoneyZone() As Boolean
        Return mbAuthorizedMoneyZone
    End Function

    Public Function AuthorizedMoneyZone2() As Boolean
        Return mbAuthorizedMoneyZone2
    End Function

    Public Function AuthorizedPrivoTra() As Boolean
        Return mbAuthorizedPrivoTra
    End Function

    Public Function AuthorizedTradeEqualizer() As Boolean
        Return mbAuthorizedTradeEqualizer
    End Function

    Public Function AuthorizedOptionsModule() As Boolean
        Return mbAuthorizedOptionsModule
    End Function

    Public Function AuthorizedOptionsModule2() As Boolean
        Return mbAuthorizedOptionsModule2
    End Function

    Public Function AuthorizedOptionsModule3() As Boolean
        Return mbAuthorizedOptionsModule3
    End Function

    Public Function AuthorizedOptionsModule4() As Boolean
        Return mbAuthorizedOptionsModule4
    End Function

    Public Function AuthorizedDalrizaInternal() As Boolean
        Return mbAuthorizedDalrizaInternal
    End Function

    Public Function AuthorizedDynamicTarget() As Boolean
        Return mbAuthorizedDynamicTarget
    End Function

    Public Function AuthorizedPairTrader() As Boolean
        Return mbAuthorizedPairTrader
    End Function

    Public Function AuthorizedProfitView() As Boolean
        Return mbAuthorizedProfitView
    End Function

    Public Function AuthorizedRecurring() As Boolean
        Return mbAuthorizedRecurring
    End Function

    ''' <summary>
    ''' Backed by the AuthorizeXPress answer.
    ''' </summary>
    Public Function OTXpress() As Boolean
        OTXpress = mbOTXpress
    End Function

    ''' <summary>
    ''' Requires Initialize to have run. Before that the array is Nothing, and any ID reaching the
    ''' last branch throws NullReferenceException. An ID past the highest one requested so far
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public Function AuthorizedSystem(ByVal nLibraryID As Integer) As Boolean
        ' 199 has no slot of its own; any ARM2 licence grants it.
        If nLibraryID = 199 Then
            ' Touches no array slot, so this branch also answers before Initialize has run, from
            ' the ARM2 flags' current values.
            AuthorizedSystem = Me.AuthorizedARM2Stocks Or Me.AuthorizedARM2Futures Or Me.AuthorizedARM2Funds
        ElseIf nLibraryID = 208 Then
            ' 208 is granted by its own answer or by any ARM3 or ARM4 licence.
            AuthorizedSystem = mabSystemAuthorized(nLibraryID) Or Me.AuthorizedARM3Stocks Or Me.AuthorizedARM3Futures Or Me.AuthorizedARM3Funds Or Me.AuthorizedARM4Stocks Or Me.AuthorizedARM4Futures Or Me.AuthorizedARM4Funds
        ElseIf nLibraryID = 215 Then
            ' The NSP IDs ignore their array slots and use the dedicated flags set by the separate
            ' NSP events.
            AuthorizedSystem = Me.AuthorizedNSP31
        ElseIf nLibraryID = 220 Then
            AuthorizedSystem = Me.AuthorizedNSP33
        ElseIf nLibraryID = 225 Then
            AuthorizedSystem = Me.AuthorizedNSP35
        ElseIf nLibraryID = 230 Then
            ' Like 199, the four NSP branches read only Boolean fields and do not need the array
            ' to exist.
            AuthorizedSystem = Me.AuthorizedNSP41
        Else
            ' IDs inside the array that were never requested, such as 1 to 199, 216, 261 to 265
            ' and 267, read False.
            AuthorizedSystem = mabSystemAuthorized(nLibraryID)
        End If
    End Function

End Class
