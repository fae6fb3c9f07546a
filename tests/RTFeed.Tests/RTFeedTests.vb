' Builds a throwaway program folder with the exchange and vendor databases, a settings file and a
' locally hosted OTWebServiceHost, then sets up the program's module globals and has RTManager
' load the RTNanexx feed, waiting for its connect event. The class is its own event subscriber:
' the handlers record field changes, bars and symbol errors in dictionaries keyed by symbol
' handle, and flag any event that arrives on a thread other than the one that built the instance.
' Each test opens a symbol or requests data, then calls WaitFor, which pumps window messages so
' the queued events can run, until the entries it needs appear. Dispose takes things down in
' reverse: the feed object, the service host, then the trade period manager.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex

' The feed and the trade period manager live in module globals, as the program has one of each.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The real-time feed as the data server drives it: RTManager loads the OmniData feed (091) from
''' the program folder by assembly and class name and hands its events to the subscriber on the
''' user interface's thread; the feed takes its servers from the settings the web service hands
''' out (here its stand-in's), which name the NeXX API stand-in's servers on 127.0.0.1.
''' </summary>
Public Class RTFeedTests
    Implements IRTManagerEvents, IDisposable

    Private ReadOnly msDir As String
    Private ReadOnly moService As OTWebServiceStandIn.OTWebServiceHost
    Private ReadOnly moManager As RTManager
    ''' <summary>
    ''' Read during field initialisation, so this is the thread that runs the constructor, the one
    ''' WaitFor later pumps; OnEvent compares against it.
    ''' </summary>
    Private ReadOnly mnUIThread As Integer = Thread.CurrentThread.ManagedThreadId
    ''' <summary>
    ''' Set only by OnConnect. InitializingAgainDeliversTheNewSessionsEvents clears it so that its
    ''' wait needs a fresh connect.
    ''' </summary>
    Private mbConnected As Boolean
    ''' <summary>
    ''' Once set it is never cleared, so one event on another thread fails any later check of it.
    ''' </summary>
    Private mbOffUIThread As Boolean
    ''' <summary>Each field change the subscriber got, by symbol handle.</summary>
    Private ReadOnly mcolFields As New Dictionary(Of Integer, List(Of Dictionary(Of enuField, Object)))
    ''' <summary>The bars the subscriber got, by symbol handle.</summary>
    Private ReadOnly mcolBars As New Dictionary(Of Integer, Object())
    ''' <summary>
    ''' Keeps only the latest error per handle; a second error for the same handle overwrites the
    ''' first.
    ''' </summary>
    Private ReadOnly mcolSymbolErrors As New Dictionary(Of Integer, enuErrorCode)

    Public Sub New()
        ' A new GUID per instance gives every test its own folder and files.
        msDir = Path.Combine(Path.GetTempPath(), "rtfeed-" & Guid.NewGuid().ToString("N"))
        ' The build's out folder, four levels above the test's base directory, supplies the
        ' databases copied next.
        Dim sOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        Directory.CreateDirectory(Path.Combine(msDir, "Dlls"))
        ' File.Copy throws if the source is missing, so a build without these databases fails in
        ' the constructor.
        File.Copy(Path.Combine(sOut, "Database", "ExchangeInfo.otd"), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        File.Copy(Path.Combine(sOut, "Dlls", "Vendors.otd"), Path.Combine(msDir, "Dlls", "Vendors.otd"))
        ' SS1 and BD1 both name the loopback address; OpenedSymbolReceivesQuotes checks that
        ' GetSessionInfo reports exactly these as the stream and history servers.
        File.WriteAllText(Path.Combine(msDir, "OTWebService.xml"),
            "<OTWebService><Setting Name=""SS1"" Value=""127.0.0.1"" /><Setting Name=""BD1"" Value=""127.0.0.1"" /></OTWebService>")
        ' The host has to exist before VTWeb.INI is written, because that file takes its Url.
        moService = New OTWebServiceStandIn.OTWebServiceHost(0, Path.Combine(msDir, "OTWebService.xml"))
        File.WriteAllText(Path.Combine(msDir, "Database", "VTWeb.INI"), "[URLs]" & vbCrLf & "OTWebService=" & moService.Url & vbCrLf)

        ' What the program's start sets up before the data server connects.
        modAppUtils.AppPath = msDir
        modUtility.InitError(msDir, "RTFeed.log")
        goGlobals = New CGlobals
        Dim oTradePeriodMgr As New VTExchangeMgr110.CTradePeriodMgr
        oTradePeriodMgr.DefaultCountry = "US"
        oTradePeriodMgr.DefaultExchange = "NASDAQ"
        ' The path is joined with a backslash, the separator the rest of the program uses.
        oTradePeriodMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oTradePeriodMgr
        goEventProcessingManager = New CEventProcessingManager

        ' As the data server connects the feed (004 CDataServer.InitializeRealtime).
        moManager = New RTManager()
        moManager.EventsSubscribe(Me)
        Dim sFeed As String = GetType(RTNanexx).Assembly.Location
        ' The trailing "/" makes the Uri treat msDir as a folder, so MakeRelativeUri gives a path
        ' from inside it to the feed assembly, e.g. ../../repo/out/Feed.dll, which becomes
        ' ..\..\repo\out\Feed.dll.
        moManager.CreateObject(New Uri(msDir & "/").MakeRelativeUri(New Uri(sFeed)).ToString().Replace("/", "\"), "RTNanexx")
        moManager.Initialize("", "user", "password", 30)
        ' If OnConnect does not arrive within WaitFor's 30 seconds, construction fails and the
        ' test never runs.
        WaitFor(Function() mbConnected)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moManager.DestroyObject()
        moService.Dispose()
        goTradePeriodMgr.Terminate()
    End Sub

    ''' <summary>
    ''' Events only reach the handlers while this loop pumps messages with DoEvents. Sleeping
    ''' without pumping would leave the condition false until the deadline.
    ''' </summary>
    Private Sub WaitFor(ByVal oCondition As Func(Of Boolean))
        Dim dUntil As Date = Now.AddSeconds(30)
        Do Until oCondition()
            ' The deadline is checked before each pump, and the failure message includes the
            ' feed's log if one was written.
            Assert.True(Now < dUntil, "Timed out; the log: " & If(File.Exists(Path.Combine(msDir, "RTFeed.log")), File.ReadAllText(Path.Combine(msDir, "RTFeed.log")), ""))
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub OpenedSymbolReceivesQuotes()
        Dim nHandle As Integer = moManager.OpenSymbol("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, False)
        Assert.NotEqual(0, nHandle)
        moManager.RequestFields(nHandle, enuField.enuFieldLast Or enuField.enuFieldBid Or enuField.enuFieldAsk)

        Dim oQuote As Dictionary(Of enuField, Object) = Nothing, oTrade As Dictionary(Of enuField, Object) = Nothing
        Dim oStats As Dictionary(Of enuField, Object) = Nothing
        ' The lambda reassigns the captured variables on every poll, keeping the first change that
        ' has each key; the wait ends only once a quote, a trade and a statistics change have all
        ' arrived.
        WaitFor(Function()
                    If mcolFields.ContainsKey(nHandle) Then
                        oQuote = mcolFields(nHandle).FirstOrDefault(Function(o) o.ContainsKey(enuField.enuFieldBid))
                        oTrade = mcolFields(nHandle).FirstOrDefault(Function(o) o.ContainsKey(enuField.enuFieldTradeTime))
                        oStats = mcolFields(nHandle).FirstOrDefault(Function(o) o.ContainsKey(enuField.enuFieldPrevClose))
                    End If
                    Return oQuote IsNot Nothing AndAlso oTrade IsNot Nothing AndAlso oStats IsNot Nothing
                End Function)

        Assert.False(mbOffUIThread)
        Dim sAPIVersion As String = "", sStreamServer As String = "", sHistoryServer As String = "", sCompositeServer As String = ""
        moManager.GetSessionInfo(sAPIVersion, sStreamServer, sHistoryServer, sCompositeServer)
        Assert.Equal({"127.0.0.1", "127.0.0.1"}, {sStreamServer, sHistoryServer})
        ' The ask is expected to sit 0.02 above the bid, compared to 6 decimal places to absorb
        ' floating-point error.
        Assert.Equal(0.02, CDbl(oQuote(enuField.enuFieldAsk)) - CDbl(oQuote(enuField.enuFieldBid)), 6)
        ' Bid sizes are expected in round lots of 100.
        Assert.Equal(0, CInt(oQuote(enuField.enuFieldBidSize)) Mod 100)
        ' The made price keeps within a tenth of the symbol's base (150).
        Assert.InRange(CDbl(oTrade(enuField.enuFieldLast)), 135.0, 165.0)
        Assert.InRange(CDbl(oTrade(enuField.enuFieldLow)), 0.01, CDbl(oTrade(enuField.enuFieldLast)))
        ' The day's statistics, which the feed asks the history server for once the interest is set.
        Assert.InRange(CDbl(oStats(enuField.enuFieldPrevClose)), CDbl(oStats(enuField.enuField52WeekLow)), CDbl(oStats(enuField.enuField52WeekHigh)))
        ' Stamped in the server's time (US Eastern), handed on in the program's (here UTC).
        Assert.InRange(CDate(oTrade(enuField.enuFieldTradeTime)), Date.UtcNow.AddMinutes(-1), Date.UtcNow.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub HistoryRequestReturnsTheMadeBars()
        Dim nHandle As Integer = moManager.OpenSymbol("MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, False)
        moManager.UseRequestEndDate = True
        ' True means only that the request was accepted; the bars come later through OnDataChange.
        Assert.True(moManager.RequestData(nHandle, #3/2/2024#, #3/15/2024#, 0, enuPeriodicity.enuPeriodDaily, 1, 1, False))
        WaitFor(Function() mcolBars.ContainsKey(nHandle))

        Dim aoBars() As Object = mcolBars(nHandle)
        ' Layout set by OnDataChange: 0 is the record count, 1 the dates, 2 to 5 open, high, low
        ' and close.
        Dim adDate() As Date = CType(aoBars(1), Date())
        Dim afOpen() As Single = CType(aoBars(2), Single()), afHigh() As Single = CType(aoBars(3), Single())
        Dim afLow() As Single = CType(aoBars(4), Single()), afClose() As Single = CType(aoBars(5), Single())
        ' The server's sessions: the weekdays from Monday 4 to Friday 15 March.
        Assert.Equal(10, CInt(aoBars(0)))
        ' The 14 days from the request's start date, with Saturdays and Sundays removed, leave
        ' exactly 10 weekdays. Only the first 10 dates are compared because the arrays may be
        ' longer than the count.
        Assert.Equal(Enumerable.Range(0, 14).Select(Function(n) #3/2/2024#.AddDays(n)).Where(Function(d) d.DayOfWeek <> DayOfWeek.Saturday AndAlso d.DayOfWeek <> DayOfWeek.Sunday), adDate.Take(10))
        For i As Integer = 0 To 9
            Assert.InRange(afClose(i), 360.0F, 440.0F)
            Assert.True(afLow(i) <= Math.Min(afOpen(i), afClose(i)) AndAlso afHigh(i) >= Math.Max(afOpen(i), afClose(i)))
        Next
    End Sub

    <Fact>
    Public Sub SymbolTheServersDoNotCarryFails()
        Dim nHandle As Integer = moManager.OpenSymbol("ZZZZ", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, False)
        Assert.True(moManager.RequestData(nHandle, Today.AddDays(-10), Today, 0, enuPeriodicity.enuPeriodDaily, 1, 1, False))
        ' Both are needed: the symbol error, and a bar delivery that closes the history request.
        WaitFor(Function() mcolSymbolErrors.ContainsKey(nHandle) AndAlso mcolBars.ContainsKey(nHandle))

        Assert.Equal(enuErrorCode.enuErrorInvalidSymbol, mcolSymbolErrors(nHandle))
        ' The history request ends, with no bars.
        Assert.Equal(0, CInt(mcolBars(nHandle)(0)))
    End Sub

    <Fact>
    Public Sub InitializingAgainDeliversTheNewSessionsEvents()
        ' As the data server connects once more (Connect to Datafeed a second time).
        mbConnected = False
        moManager.Initialize("", "user", "password", 30)
        WaitFor(Function() mbConnected)
        Assert.False(mbOffUIThread)
    End Sub

#Region "IRTManagerEvents"
    Private Sub OnEvent()
        If Thread.CurrentThread.ManagedThreadId <> mnUIThread Then mbOffUIThread = True
    End Sub

    Public Sub OnConnect() Implements IRTManagerEvents.OnConnect
        OnEvent()
        mbConnected = True
    End Sub

    Public Sub OnMultiFieldChange(lSymbolHandle As Integer, nNumFieldChanges As Integer, atFieldChanges() As t_RTFieldChange) Implements IRTManagerEvents.OnMultiFieldChange
        OnEvent()
        ' A handle's list is created on its first change, so ContainsKey in the tests means at
        ' least one change has arrived.
        If Not mcolFields.ContainsKey(lSymbolHandle) Then mcolFields.Add(lSymbolHandle, New List(Of Dictionary(Of enuField, Object)))
        For i As Integer = 0 To nNumFieldChanges - 1
            Dim oChange As New Dictionary(Of enuField, Object)
            For j As Integer = 0 To atFieldChanges(i).nNumFields - 1
                ' Field j pairs with value j; if a field repeats within one change, the later
                ' value wins.
                oChange(atFieldChanges(i).anFields(j)) = atFieldChanges(i).aoValues(j)
            Next
            mcolFields(lSymbolHandle).Add(oChange)
        Next
    End Sub

    Public Sub OnDataChange(lSymbolHandle As Integer, nPeriodicity As enuPeriodicity, nCompression As Short, nNumRecs As Integer, adDateTime() As Date, afOpen() As Single, afHigh() As Single, afLow() As Single, afClose() As Single, afVolume() As Single, afOpenInt() As Single, bEndOfData As Boolean, bCorrection As Boolean) Implements IRTManagerEvents.OnDataChange
        OnEvent()
        ' Each delivery replaces the previous one for the handle, and the tests stop waiting at
        ' the first delivery.
        mcolBars(lSymbolHandle) = New Object() {nNumRecs, adDateTime, afOpen, afHigh, afLow, afClose}
    End Sub

    ''' <summary>
    ''' This and the other empty handlers are required by the interface. Single-field changes
    ''' through OnFieldChange are not recorded, so the quote test relies on multi-field changes.
    ''' </summary>
    Public Sub OnLogon(nErrCode As enuErrorCode) Implements IRTManagerEvents.OnLogon
    End Sub

    Public Sub OnDisconnect(nErrCode As enuErrorCode) Implements IRTManagerEvents.OnDisconnect
    End Sub

    Public Sub OnSymbolError(lSymbolHandle As Integer, nErrCode As enuErrorCode) Implements IRTManagerEvents.OnSymbolError
        OnEvent()
        mcolSymbolErrors(lSymbolHandle) = nErrCode
    End Sub

    Public Sub OnStatusMessage(sMessage As String) Implements IRTManagerEvents.OnStatusMessage
    End Sub

    Public Sub OnUserMessage(sMessage As String) Implements IRTManagerEvents.OnUserMessage
    End Sub

    Public Sub OnError(nErrCode As enuErrorCode, sErrDesc As String, sSource As String) Implements IRTManagerEvents.OnError
    End Sub

    Public Sub OnTimeSinceLastUpdate(nNumSeconds As Integer) Implements IRTManagerEvents.OnTimeSinceLastUpdate
    End Sub

    Public Sub OnFieldChange(lSymbolHandle As Integer, nNumFields As Short, anFields() As enuField, avValues() As Object, bCorrection As Boolean) Implements IRTManagerEvents.OnFieldChange
    End Sub

    Public Sub OnServerCorrection(sCountry As String, sExchange As String, nSymbolType As enuSymbolType, sSymbol As String, nPeriodicity As enuPeriodicity, nCompression As Short) Implements IRTManagerEvents.OnServerCorrection
    End Sub
#End Region
End Class
