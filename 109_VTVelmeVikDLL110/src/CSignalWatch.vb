' Answers the requests that outside components make of the running program and passes the
' brokerage engine's notifications on to whoever subscribed. Reads and commands go to the launch
' object (usually cast to IOTProcessCallback), its main window, or the global managers for
' settings, the focus list world, voting, trade periods and the data server. Members that act on
' one chart find its window by symbol, periodicity and compression, and do nothing or return False
' when no such chart is open. Subscribers sit in six dictionaries whose handles come from one
' shared counter. Each notification copies the subscribers into a list before calling them, so a
' callback can unsubscribe without breaking the loop.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VTProcess110

''' <summary>
''' The signal watch (IOTSignalWatch): what the brokerage engine, the chart templates, the data
''' library and the pattern windows ask of the running program (its data objects, charts,
''' profile, lists, dates and settings), and the hub of the program's notifications: the
''' brokerage engine notifies it (orders, positions, alerts, fulcrums, brokers), and it hands each
''' notification on to whoever subscribed.
''' </summary>
Public Class CSignalWatch
    Implements IOTSignalWatch
    Implements IAlertNotify, IFulcrumNotify, IOrderEventsNotify, IPositionEventsNotify, IOrderNotificationEventsNotify, IBrokerEventsNotify

    ''' <summary>
    ''' Many members cast this to IOTProcessCallback. Its Main is checked for Nothing in several
    ''' places because the main window may not exist yet.
    ''' </summary>
    Private ReadOnly moLaunch As CVTLaunch
    ''' <summary>
    ''' Created once with the instance, so IndicatorLib hands every caller the same library object.
    ''' </summary>
    Private ReadOnly moIndicatorLib As New VTIndi110.CIndicatorLib
    ''' <summary>
    ''' Each dictionary is keyed by a handle that Subscribe makes, one dictionary per kind of
    ''' notification. The references are ReadOnly, but entries come and go with subscribe and
    ''' unsubscribe calls.
    ''' </summary>
    Private ReadOnly mcolAnalyzeNotify As New Dictionary(Of String, INSAnalyzeNotify)
    Private ReadOnly mcolOrderNotify As New Dictionary(Of String, IOrderEventsNotify)
    Private ReadOnly mcolAlertNotify As New Dictionary(Of String, IAlertNotify)
    Private ReadOnly mcolFulcrumNotify As New Dictionary(Of String, IFulcrumNotify)
    Private ReadOnly mcolPositionNotify As New Dictionary(Of String, IPositionEventsNotify)
    Private ReadOnly mcolBrokerNotify As New Dictionary(Of String, IBrokerEventsNotify)
    ''' <summary>
    ''' One counter serves all six dictionaries, so no two handles repeat across kinds. For example,
    ''' an order subscription and then an alert subscription get "SignalWatch1" and "SignalWatch2".
    ''' A handle passed to the wrong kind's unsubscribe method removes nothing, because
    ''' Dictionary.Remove of a missing key just returns False.
    ''' </summary>
    Private mnHandle As Integer
    ''' <summary>
    ''' Set by SetEliteTraderConnection, which EliteConnectionUpdate also calls.
    ''' </summary>
    Private mbEliteConnected As Boolean
    ''' <summary>
    ''' Held only in this field with "Symbol" as the start value. Setting FLSort stores the text and
    ''' re-sorts nothing here.
    ''' </summary>
    Private msFLSort As String = "Symbol"

    ''' <summary>
    ''' The launch object must outlive this instance, because nearly every member goes through it.
    ''' </summary>
    Friend Sub New(ByVal oLaunch As CVTLaunch)
        moLaunch = oLaunch
    End Sub

    ''' <summary>
    ''' Increments the shared counter first, so the first handle handed out is "SignalWatch1". The
    ''' new key can never already be in the dictionary, so the indexer only adds.
    ''' </summary>
    Private Function Subscribe(Of T)(ByVal colNotify As Dictionary(Of String, T), ByVal oNotifee As T) As String
        mnHandle += 1
        Dim sHandle As String = "SignalWatch" & mnHandle
        colNotify(sHandle) = oNotifee
        Return sHandle
    End Function

    ''' <summary>
    ''' Returns Nothing both before the main window exists and when no chart is active. Callers fall
    ''' back to global settings in that case.
    ''' </summary>
    Private Function ActiveChart() As CChartWindow
        Return If(moLaunch.Main Is Nothing, Nothing, moLaunch.Main.ActiveChart)
    End Function

    ''' <summary>The chart of the symbol in the timeframe (Nothing when it isn't charted).</summary>
    Private Function FindChart(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CChartWindow
        If moLaunch.Main Is Nothing Then Return Nothing
        ' The symbol is compared without regard to case, while periodicity and compression must
        ' match exactly. Country and exchange are not compared, so the first open window with that
        ' symbol and timeframe wins.
        Return moLaunch.Main.Windows.Values.FirstOrDefault(Function(w) String.Compare(w.Symbol.sSymbol, sSymbol, True) = 0 AndAlso w.Periodicity = nPeriodicity AndAlso w.Compression = nCompression)
    End Function

    ''' <summary>A settings file named without a folder is the program folder's.</summary>
    Private Shared Function ResolvePath(ByVal sFile As String) As String
        ' A name with either slash is returned unchanged. A bare name gets the program folder, so
        ' "Data.ini" becomes AppPath & "\Data.ini".
        If sFile.Contains("\") OrElse sFile.Contains("/") Then Return sFile
        Return VelnoMex.modAppUtils.AppPath & "\" & sFile
    End Function

#Region "IOTSignalWatch"
    Public ReadOnly Property Periodicity() As ZenveLor.enuPeriodicity Implements IOTSignalWatch.Periodicity
        Get
            ' With no active chart this falls back to the global main periodicity. Compression
            ' below does the same, so both always describe one timeframe.
            Return If(ActiveChart() Is Nothing, goGlobals.MainPeriodicity, ActiveChart().Periodicity)
        End Get
    End Property

    Public ReadOnly Property Compression() As Short Implements IOTSignalWatch.Compression
        Get
            Return If(ActiveChart() Is Nothing, goGlobals.MainCompression, ActiveChart().Compression)
        End Get
    End Property

    Public Property Mode() As ZenveLor.enuMode Implements IOTSignalWatch.Mode
        Get
            Return goGlobals.Mode
        End Get
        Set(ByVal vValue As enuMode)
            goGlobals.Mode = vValue
        End Set
    End Property

    Public Property FLVisible() As Boolean Implements IOTSignalWatch.FLVisible
        Get
            Return CType(moLaunch, IOTProcessCallback).FLVisible
        End Get
        Set(ByVal vValue As Boolean)
            CType(moLaunch, IOTProcessCallback).FLVisible = vValue
        End Set
    End Property

    Public Property ChartDate() As Date Implements IOTSignalWatch.ChartDate
        Get
            Return CType(moLaunch, IOTProcessCallback).ChartDate
        End Get
        Set(ByVal vValue As Date)
            ' The date is stored before UpdateChartDate runs, so the update works from the new
            ' value.
            CType(moLaunch, IOTProcessCallback).ChartDate = vValue
            CType(moLaunch, IOTProcessCallback).UpdateChartDate()
        End Set
    End Property

    Public Property ChartBars() As Short Implements IOTSignalWatch.ChartBars
        Get
            ' ChartDays is clamped to the Short range, so 40000 days reads back as 32767. The
            ' setter writes the Short straight through.
            Return CShort(Math.Min(Short.MaxValue, CType(moLaunch, IOTProcessCallback).ChartDays))
        End Get
        Set(ByVal vValue As Short)
            CType(moLaunch, IOTProcessCallback).ChartDays = vValue
        End Set
    End Property

    Public ReadOnly Property GetField(ByVal sSymbol As String, ByVal sField As String) As Object Implements IOTSignalWatch.GetField
        Get
            ' A field of the symbol's row in the symbols database (its name, exchange, earnings...).
            Dim oSymbol As CSymbol = CType(GetSymbol(sSymbol, goTradePeriodMgr.DefaultCountry), CSymbol)
            ' Nothing covers both an unknown symbol and a field the symbol doesn't have. The
            ' lookup always uses the trade period manager's default country.
            If oSymbol Is Nothing OrElse Not oSymbol.IsField(sField) Then Return Nothing
            ' The field's value comes back in its string form, whatever its stored type.
            Return oSymbol.GetFieldString(sField)
        End Get
    End Property

    Public ReadOnly Property ProfileName() As String Implements IOTSignalWatch.ProfileName
        Get
            Return If(goProfile Is Nothing, String.Empty, goProfile.Name)
        End Get
    End Property

    ''' <summary>
    ''' With no profile open, ProfileName is empty and this yields " (Game)". NewLabProfileName
    ''' behaves the same way with " (Lab)".
    ''' </summary>
    Public ReadOnly Property GameProfileName() As String Implements IOTSignalWatch.GameProfileName
        Get
            ' The profile a game (playback with a server) runs in: the open one with the game suffix.
            Return ProfileName & " (Game)"
        End Get
    End Property

    Public ReadOnly Property NewLabProfileName() As String Implements IOTSignalWatch.NewLabProfileName
        Get
            ' The profile the lab mode copies the open one into.
            Return ProfileName & " (Lab)"
        End Get
    End Property

    Public ReadOnly Property ProfileDate() As Date Implements IOTSignalWatch.ProfileDate
        Get
            ' Date.MinValue stands for "no date" both when no profile is open and when its
            ' database file is missing.
            If goProfile Is Nothing OrElse Not IO.File.Exists(goProfile.ProfileDatabase) Then Return Date.MinValue
            ' The profile's date is the database file's last write time, in local time.
            Return IO.File.GetLastWriteTime(goProfile.ProfileDatabase)
        End Get
    End Property

    Public ReadOnly Property LastDPDate(ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date Implements IOTSignalWatch.LastDPDate
        Get
            ' The lookup is always a stock in the default country with no exchange and no notify
            ' object. A symbol of another type may therefore not be found.
            Dim oData As IOTRTData = VTProcess110.modMain.goDataServer.GetReference(sSymbol, goTradePeriodMgr.DefaultCountry, "", enuSymbolType.enuSymbolTypeStock, Nothing)
            If oData Is Nothing Then Return Date.MinValue
            Dim oDP As IOTDP = oData.DP(nPeriodicity, nCompression)
            ' The result goes into the property name rather than a Return, so the reference is
            ' still freed on the next line. The last bar is at index NumRec - 1; with 250 bars
            ' that is Date(249). Zero bars gives Date.MinValue.
            LastDPDate = If(oDP Is Nothing OrElse oDP.NumRec = 0, Date.MinValue, oDP.Date(oDP.NumRec - 1))
            ' Every GetReference here is paired with a FreeReference before leaving, so the data
            ' server's reference count stays balanced.
            VTProcess110.modMain.goDataServer.FreeReference(CType(oData, VTProcess110.CRTData), Nothing)
        End Get
    End Property

    Public Property IniFile(ByVal sFile As String, ByVal sSection As String, ByVal sItem As String) As String Implements IOTSignalWatch.IniFile
        Get
            ' A missing file, section or item reads as "", the default passed here.
            Return CIni.LoadStringFromIni(ResolvePath(sFile), sSection, sItem, "")
        End Get
        Set(ByVal vValue As String)
            CIni.SaveStringToIni(ResolvePath(sFile), sSection, sItem, vValue)
        End Set
    End Property

    Public ReadOnly Property AppPath() As String Implements IOTSignalWatch.AppPath
        Get
            Return VelnoMex.modAppUtils.AppPath
        End Get
    End Property

    Public ReadOnly Property Version() As Short Implements IOTSignalWatch.Version
        Get
            ' The interface's version this program answers to.
            Return 110
        End Get
    End Property

    Public ReadOnly Property Initialized() As Boolean Implements IOTSignalWatch.Initialized
        Get
            ' VTStatus fills both flags by reference.
            Dim bInitialized, bExiting As Boolean
            If moLaunch.Main Is Nothing Then Return False
            CType(moLaunch.Main, IVTMDIMain).VTStatus(bInitialized, bExiting)
            ' Answers True only while the main window has finished starting and is not shutting
            ' down. Before the main window exists it answers False.
            Return bInitialized AndAlso Not bExiting
        End Get
    End Property

    Public ReadOnly Property CommandCount() As Integer Implements IOTSignalWatch.CommandCount
        Get
            Return CType(moLaunch, IOTProcessCallback).ProcessSymbolCmdCount()
        End Get
    End Property

    ''' <summary>
    ''' The handle comes back by reference, and the caller must keep it to unsubscribe later. The
    ''' other Subscribe methods work the same way with their own dictionaries.
    ''' </summary>
    Public Sub SubscribeAnalyzeNotification(ByVal oNotifee As INSAnalyzeNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeAnalyzeNotification
        sHandle = Subscribe(mcolAnalyzeNotify, oNotifee)
    End Sub

    Public Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribeAnalyzeNotification
        ' Removing an unknown or already-removed handle does nothing, as with every unsubscribe
        ' method here.
        mcolAnalyzeNotify.Remove(sHandle)
    End Sub

    Public Sub SubscribeOrderNotification(ByVal oNotifee As IOrderEventsNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeOrderNotification
        sHandle = Subscribe(mcolOrderNotify, oNotifee)
    End Sub

    Public Sub UnSubscribeOrderNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribeOrderNotification
        mcolOrderNotify.Remove(sHandle)
    End Sub

    Public Sub SubscribeAlertNotification(ByVal oNotifee As IAlertNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeAlertNotification
        sHandle = Subscribe(mcolAlertNotify, oNotifee)
    End Sub

    Public Sub UnSubscribeAlertNotification(ByVal sName As String) Implements IOTSignalWatch.UnSubscribeAlertNotification
        mcolAlertNotify.Remove(sName)
    End Sub

    Public Sub SubscribeFulcrumNotification(ByVal oNotifee As IFulcrumNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeFulcrumNotification
        sHandle = Subscribe(mcolFulcrumNotify, oNotifee)
    End Sub

    Public Sub UnSubscribeFulcrumNotification(ByVal sName As String) Implements IOTSignalWatch.UnSubscribeFulcrumNotification
        mcolFulcrumNotify.Remove(sName)
    End Sub

    Public Sub SubscribePositionNotification(ByVal oNotifee As IPositionEventsNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribePositionNotification
        sHandle = Subscribe(mcolPositionNotify, oNotifee)
    End Sub

    Public Sub UnSubscribePositionNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribePositionNotification
        mcolPositionNotify.Remove(sHandle)
    End Sub

    Public Sub SubscribeBrokerNotification(ByVal oNotifee As IBrokerEventsNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeBrokerNotification
        sHandle = Subscribe(mcolBrokerNotify, oNotifee)
    End Sub

    Public Sub UnSubscribeBrokerNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribeBrokerNotification
        mcolBrokerNotify.Remove(sHandle)
    End Sub

    ''' <summary>
    ''' The active chart keeps its symbol and only switches timeframe. With no active chart the call
    ''' does nothing.
    ''' </summary>
    Public Sub PeriodicityCompression(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements IOTSignalWatch.PeriodicityCompression
        ' The active chart shows the timeframe.
        If Not ActiveChart() Is Nothing Then moLaunch.Main.ShowSymbol(ActiveChart(), ActiveChart().Symbol, nPeriodicity, nCompression)
    End Sub

    Public Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oNotify As ZenveLor.IOTDataNotify) As IOTRTData Implements IOTSignalWatch.GetDataReference
        ' The caller owns the reference and must release it with FreeDataReference, using the same
        ' notify object.
        Return VTProcess110.modMain.goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, oNotify)
    End Function

    ''' <summary>The data server's object of the symbol, with the symbol's data source (as a chart's), so that a feed's symbol can ask the feed for its bars.</summary>
    Public Function GetDataReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) As IOTRTData Implements IOTSignalWatch.GetDataReferenceEx
        ' The Ex lookup also registers the tick notify object. FreeDataReferenceEx is its
        ' counterpart.
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, oNotify, oNotifyTicks)
        ' The data source is filled in only when the object has none yet and the world exists. A
        ' source that is already set is never overwritten.
        If Not oData Is Nothing AndAlso Len(oData.DataSource) = 0 AndAlso Not goWorld Is Nothing Then
            Dim sDataSource As String = String.Empty, sDataPath As String = String.Empty
            ' The world's setting for the symbol fills both ByRef strings. These start empty, so
            ' if the world sets nothing the object gets empty values.
            CType(goWorld, CWorld).GetDataSource(sSymbol, sDataSource, sDataPath)
            oData.SetDataSource(sDataSource, sDataPath)
        End If
        Return oData
    End Function

    Public Sub FreeDataReference(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify) Implements IOTSignalWatch.FreeDataReference
        VTProcess110.modMain.goDataServer.FreeReference(CType(oData, VTProcess110.CRTData), oNotify)
    End Sub

    Public Sub FreeDataReferenceEx(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) Implements IOTSignalWatch.FreeDataReferenceEx
        VTProcess110.modMain.goDataServer.FreeReferenceEx(CType(oData, VTProcess110.CRTData), False, oNotify, oNotifyTicks)
    End Sub

    Public Function CreatePlottable(ByVal sProgID As String) As IZalviRo Implements IOTSignalWatch.CreatePlottable
        Return VTVotingEngine110.CVotingEngineLib.CreatePlottableObject(sProgID)
    End Function

    Public Function IndicatorLib() As INSIndicatorLib Implements IOTSignalWatch.IndicatorLib
        Return moIndicatorLib
    End Function

    Public Function GetAllStops(ByRef SasNames() As String, ByRef asProgIDs() As String) As Integer Implements IOTSignalWatch.GetAllStops
        ' The SortedList keeps stops ordered by key, and both arrays come out in that order,
        ' pairing name i with ProgID i.
        Dim oStops As SortedList = VTVotingEngine110.modSDK.gcolAllStops
        ' With no stops, ReDim(-1) yields zero-length arrays and the function returns 0.
        ReDim SasNames(oStops.Count - 1)
        ReDim asProgIDs(oStops.Count - 1)
        For nIndex As Integer = 0 To oStops.Count - 1
            SasNames(nIndex) = CStr(oStops.GetKey(nIndex))
            asProgIDs(nIndex) = CStr(oStops.GetByIndex(nIndex))
        Next
        Return oStops.Count
    End Function

    Public Sub CancelProcess() Implements IOTSignalWatch.CancelProcess
        goProcess.CancelProcess()
    End Sub

    Public Function ProcessIsCancellable() As Boolean Implements IOTSignalWatch.ProcessIsCancellable
        Return goProcess.ProcessIsCancelable
    End Function

    Public Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Implements IOTSignalWatch.RefreshChart
        ' Only the symbol is used; country, exchange and type play no part in which chart reloads.
        CType(moLaunch, IOTProcessCallback).ChartBookReload(False, sSymbol)
    End Sub

    Public Sub RefreshCharts() Implements IOTSignalWatch.RefreshCharts
        CType(moLaunch, IOTProcessCallback).ChartBookReload(True, String.Empty)
    End Sub

    Public Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String) As INSSymbol Implements IOTSignalWatch.GetSymbol
        Dim tDP, tSymbol As tSymbol
        ' The invalid symbol type lets the resolver match any type. The data-point record it also
        ' fills is not used here. Nothing is returned when the symbol can't be resolved.
        If Not CType(moLaunch, IOTProcessCallback).ResolveSymbolEx(sSymbol, sCountry, "", enuSymbolType.enuSymbolTypeInvalid, tDP, tSymbol) Then Return Nothing
        ' The symbol is queried by its resolved fields, not the caller's text, so case or country
        ' differences are settled by the resolver. "SignalWatch" is the tag passed with the query.
        Return New CSymbol().QuerySymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, "SignalWatch")
    End Function

    Public Function GetMarketDate(ByVal oTP As INSTradePeriodPC) As Date Implements IOTSignalWatch.GetMarketDate
        Return CProcessUtils.GetMarketDateTP(oTP)
    End Function

    Public Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal lAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short) Implements IOTSignalWatch.EnableTrendlineAlert
        ' The alert of a trend line of the symbol's chart is switched on or off (the alert manager's).
        If goAlertManager Is Nothing Then Exit Sub
        ' The alert manager is cast to its concrete type to look the alert up by ID.
        Dim oAlert As IAlert = CType(goAlertManager, VTBrokerageEngine110.CVTAlertManager).GetAlert(lAlertID)
        ' Enabling sets the alert Active and disabling sets it Expired. An unknown ID changes
        ' nothing, but the chart below still reloads.
        If Not oAlert Is Nothing Then oAlert.Status = If(bEnable, IAlertManager.enuAlertStatus.Alert_Active, IAlertManager.enuAlertStatus.Alert_Expired)
        RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    ''' <summary>
    ''' Here the only step is reloading the symbol's chart, and only when bRemoveChart is True.
    ''' </summary>
    Public Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal lAlertID As Integer, ByVal bRemoveChart As Boolean) Implements IOTSignalWatch.RemoveTrendlineAlert
        ' The alert manager removes the alert and asks for its line to leave the symbol's chart.
        If bRemoveChart Then RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    Public Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal lFulcrumID As Integer) Implements IOTSignalWatch.RemoveFulcrum
        ' A fulcrum drawn on the symbol's chart is removed from the fulcrum manager.
        If goBrokerManager Is Nothing OrElse goBrokerManager.GlobalFulcrumManager Is Nothing Then Exit Sub
        goBrokerManager.GlobalFulcrumManager.DeleteFulcrum(lFulcrumID)
        RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    Public Function LoadedPCs(ByRef anPeriodicities() As ZenveLor.enuPeriodicity, ByRef anCompressions() As Short) As Integer Implements IOTSignalWatch.LoadedPCs
        ' The loaded timeframes come in the SortedList's key order, and the two arrays keep it in
        ' parallel. With none loaded the arrays are zero-length and the function returns 0.
        Dim oPeriods As SortedList(Of CPeriod, CPeriod) = VTProcess110.modMain.goDataServer.PeriodicitiesEx()
        ReDim anPeriodicities(oPeriods.Count - 1)
        ReDim anCompressions(oPeriods.Count - 1)
        Dim nIndex As Integer
        For Each oPeriod As CPeriod In oPeriods.Values
            anPeriodicities(nIndex) = oPeriod.Periodicity
            anCompressions(nIndex) = oPeriod.Compression
            ' The index is kept by hand because For Each over Values gives no position.
            nIndex += 1
        Next
        Return oPeriods.Count
    End Function

    Public Sub SetEliteTraderConnection(ByVal bConnected As Boolean) Implements IOTSignalWatch.SetEliteTraderConnection
        mbEliteConnected = bConnected
        ' The trade menus and toolbars are redrawn to show the new connection state. Before the
        ' main window exists only the flag changes.
        If Not moLaunch.Main Is Nothing Then moLaunch.Main.UI.UpdateTradeViewUI()
    End Sub

    ''' <summary>The brokerage engine connected the broker: the brokerage's menus and toolbars show it.</summary>
    Public Sub SetBroker(ByVal sBroker As String) Implements IOTSignalWatch.SetBroker
        If Not moLaunch.Main Is Nothing Then moLaunch.Main.UI.UpdateTradeViewUI()
    End Sub

    Public Sub RefreshRowFL(ByVal sSymbol As String) Implements IOTSignalWatch.RefreshRowFL
        ' Country, exchange and type are left empty because RefreshChart looks only at the symbol.
        RefreshChart(sSymbol, "", "", enuSymbolType.enuSymbolTypeInvalid)
    End Sub

    ''' <summary>
    ''' Only bEnable = True with a broker manager present opens the window. False does nothing.
    ''' </summary>
    Public Sub NotificationsAlert(ByVal bEnable As Boolean) Implements IOTSignalWatch.NotificationsAlert
        ' Order notifications waiting: the brokerage's notification window shows them.
        If bEnable AndAlso Not goBrokerManager Is Nothing Then goBrokerManager.ShowNotifications()
    End Sub

    Public Sub PerformDalrizaSubCheck() Implements IOTSignalWatch.PerformDalrizaSubCheck
        ' The subscription is checked with the web service; the licence is read again either way.
        Dim oWeb As New VTWeb110.CWebComm
        ' The ID and password are read from the Registration section, defaulting to "". The call's
        ' result is not checked.
        oWeb.DoSubscriptionCheck(goGlobals.goIni.LoadData("Registration", "DalrizaID", ""), goGlobals.goIni.LoadData("Registration", "DalrizaPW", ""), "")
        ' The security object is re-initialized whether the web check succeeded or not, so its
        ' Authorized flags are read again.
        moLaunch.moSecurity.Initialize()
    End Sub

    Public Sub RefreshBrokerList() Implements IOTSignalWatch.RefreshBrokerList
        ' Menus are enabled according to the security object's current authorization flags.
        If Not moLaunch.Main Is Nothing Then moLaunch.Main.UI.EnableMenus(True, moLaunch.moSecurity.AuthorizedPRO, moLaunch.moSecurity.AuthorizedEliteTrader)
    End Sub

    ''' <summary>
    ''' SELECT INTO creates the new table from the focus list rows of the named group. The OR term
    ''' makes an empty list name copy every row: with "" the filter becomes "[NVIndustry] = '' OR ''
    ''' = ''", which holds for each row.
    ''' </summary>
    Public Sub CreateListSymbolsTable(ByVal sTableName As String, ByVal sListName As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements IOTSignalWatch.CreateListSymbolsTable
        ' A table of the list's symbols (the focus list's rows of that group) in the profile's database.
        goGlobals.gdbProfile.Execute("SELECT * INTO [" & sTableName & "] FROM [FocusList] WHERE [NVIndustry] = '" & SQLFixup(sListName) & "' OR '" & SQLFixup(sListName) & "' = ''")
    End Sub

    ''' <summary>A chart book page: a folder of ChartBooks\ holding its charts' list (Charts.txt).</summary>
    Friend Shared Function PageFolder(ByVal sPageName As String) As String
        ' A page called "Tech" maps to AppPath\ChartBooks\Tech, whose Charts.txt holds one line
        ' per chart.
        Return IO.Path.Combine(VelnoMex.modAppUtils.AppPath, "ChartBooks", sPageName)
    End Function

    Public Function CreatePage(ByVal sPageName As String) As Boolean Implements IOTSignalWatch.CreatePage
        Dim sPage As String = PageFolder(sPageName)
        ' An existing page is left as it is and reported as False, so a True result means the
        ' folder was made by this call.
        If IO.Directory.Exists(sPage) Then Return False
        IO.Directory.CreateDirectory(sPage)
        Return True
    End Function

    Public Sub DeletePage(ByVal sPageName As String) Implements IOTSignalWatch.DeletePage
        Dim sPage As String = PageFolder(sPageName)
        ' The delete is recursive, so the page's Charts.txt goes with it. A missing page is
        ' ignored.
        If IO.Directory.Exists(sPage) Then IO.Directory.Delete(sPage, True)
    End Sub

    Public Function AddChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nChartWidth As Short, ByVal nChartHeight As Short, ByVal nNumBars As Integer) As Boolean Implements IOTSignalWatch.AddChart
        ' A chart of the symbol joins the page (and opens).
        Dim sPage As String = PageFolder(sPageName)
        If Not IO.Directory.Exists(sPage) Then Return False
        ' Each chart adds one line: symbol, periodicity as its number, compression and bar count,
        ' comma-separated. For example, symbol ABC, compression 5 and 300 bars gives
        ' "ABC,<periodicity number>,5,300". The line is written before the symbol is resolved, so
        ' it stays even when the method then returns False.
        IO.File.AppendAllText(IO.Path.Combine(sPage, "Charts.txt"), sSymbol & "," & CInt(nPeriodicity) & "," & nCompression & "," & nNumBars & vbCrLf)
        Dim tSymbol As tSymbol
        If Not moLaunch.Main.ResolveSymbol(sSymbol, tSymbol) Then Return False
        Dim oWindow As CChartWindow = moLaunch.Main.OpenChart(tSymbol, nPeriodicity, nCompression)
        ' The size changes only when both width and height are positive. Zero or negative keeps
        ' the window's current size, and the window keeps its position.
        If nChartWidth > 0 AndAlso nChartHeight > 0 Then oWindow.Window.MoveIt(oWindow.Window.Left, oWindow.Window.Top, nChartWidth, nChartHeight)
        Return True
    End Function

    Public Sub SaveChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal sPath As String) Implements IOTSignalWatch.SaveChart
        ' The chart of the symbol is saved as a picture.
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Exit Sub
        ' Only a window that is a Windows Forms Form can be drawn to a bitmap. Any other window
        ' type saves nothing.
        Dim oForm As Form = TryCast(oWindow.Window, Form)
        If oForm Is Nothing Then Exit Sub
        ' The bitmap matches the client area, so the title bar and borders are left out. Using
        ' disposes it even if saving fails.
        Using oBitmap As New Drawing.Bitmap(oForm.ClientSize.Width, oForm.ClientSize.Height)
            oForm.DrawToBitmap(oBitmap, New Drawing.Rectangle(0, 0, oBitmap.Width, oBitmap.Height))
            oBitmap.Save(sPath)
        End Using
    End Sub

    Public Function MainHandle() As Integer Implements IOTSignalWatch.MainHandle
        Return goMainWindow.Handle
    End Function

    Public Sub DeleteListSymbolsTable(ByVal sTableName As String) Implements IOTSignalWatch.DeleteListSymbolsTable
        goGlobals.gdbProfile.Execute("DROP TABLE [" & sTableName & "]")
    End Sub

    Public Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer Implements IOTSignalWatch.GetSimulationOrdersFromPortfolio
        Return goBrokerManager.GetSimulationOrdersFromPortfolio(sAccountName, aoOrders)
    End Function

    Public Function GetAnalyzeSettings(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings) As Boolean Implements IOTSignalWatch.GetAnalyzeSettings
        ' The default trade period for the timeframe is looked up first and passed along with it.
        Return goWorld.GetAnalyzeSettings(goTradePeriodMgr.DefaultTP(nPeriodicity, nCompression), nPeriodicity, nCompression, tSettings)
    End Function

    ''' <summary>
    ''' The brokerage engine resets its open valuations (its SynchOpenPositions calls this first and
    ''' then sets each position anew through the world); the program keeps none of its own.
    ''' </summary>
    Public Function ResetOpenPositions() As Boolean Implements IOTSignalWatch.ResetOpenPositions
        ' No positions are reset here. The answer only tells the engine whether a broker manager
        ' exists.
        Return Not goBrokerManager Is Nothing
    End Function

    Public Function RefreshList(ByVal sListID As String) As Boolean Implements IOTSignalWatch.RefreshList
        ' The world is rebuilt from the database before the check, so a group added since the last
        ' update is found.
        goWorld.UpdateWorld(True)
        ' An empty list ID counts as existing, so the answer is True.
        Return goWorld.GroupExists(sListID) OrElse Len(sListID) = 0
    End Function

    Public Function SetFieldLong(ByVal sSymbol As String, ByVal sCountry As String, ByVal sField As String, ByVal nValue As Integer) As Boolean Implements IOTSignalWatch.SetFieldLong
        Dim oSymbol As CSymbol = CType(GetSymbol(sSymbol, sCountry), CSymbol)
        ' False covers both an unknown symbol and an unknown field, and then nothing is written.
        If oSymbol Is Nothing OrElse Not oSymbol.IsField(sField) Then Return False
        oSymbol.SetField(sField, nValue)
        Return True
    End Function

    Public Function TimeZoneMgr() As INSTimeZoneMgr Implements IOTSignalWatch.TimeZoneMgr
        Return goTradePeriodMgr.TimeZoneMgr
    End Function

    Public Sub BrokerDisconnected() Implements IOTSignalWatch.BrokerDisconnected
        ' The snapshot lets a subscriber unsubscribe inside its callback. Subscribers are told the
        ' default broker's name with auto-reconnect True.
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList()
            oNotify.OnDisconnect(goBrokerManager.DefaultBroker.Name, True)
        Next
    End Sub

    Public Sub BrokerReconnected() Implements IOTSignalWatch.BrokerReconnected
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList()
            oNotify.OnConnect(goBrokerManager.DefaultBroker.Name)
        Next
    End Sub

    Public Sub EliteConnectionUpdate(ByVal bConnected As Boolean) Implements IOTSignalWatch.EliteConnectionUpdate
        ' Same effect as SetEliteTraderConnection: the flag is stored and the trade UI redrawn.
        SetEliteTraderConnection(bConnected)
    End Sub

    Public Function DoBrokerageAgreementCheck() As Boolean Implements IOTSignalWatch.DoBrokerageAgreementCheck
        ' The user's brokerage agreement, as the web service knows it.
        Dim oWeb As New VTWeb110.CWebComm
        Return oWeb.HasBrokerageAgreement(goGlobals.goIni.LoadData("Registration", "DalrizaID", ""), goGlobals.goIni.LoadData("Registration", "DalrizaPW", ""))
    End Function

    Public Sub SetMarketDateMode(ByVal bFixed As Boolean) Implements IOTSignalWatch.SetMarketDateMode
        ' The trade period manager and the profile get the same mode, so reopening the profile
        ' restores it.
        goTradePeriodMgr.FixedMarketDate = bFixed
        goProfile.FixedMarketDate = bFixed
    End Sub

    Public Sub SetMarketDate(ByVal dMarketDate As Date) Implements IOTSignalWatch.SetMarketDate
        goTradePeriodMgr.MarketDate = dMarketDate
        ' The profile keeps the date as well, and every chart reloads so it shows bars up to the
        ' new date.
        goProfile.MarketDate = dMarketDate
        RefreshCharts()
    End Sub

    Public Sub SwitchSessionsView(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Implements IOTSignalWatch.SwitchSessionsView
        ' The symbol's charts show all sessions, or the regular one only (the other of the two).
        goGlobals.AllSessions = Not goGlobals.AllSessions
        VTProcess110.modMain.goDataServer.UpdateAllSessions(goGlobals.AllSessions)
        RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    Public Sub GetWebINIFile(ByVal bRetry As Boolean) Implements IOTSignalWatch.GetWebINIFile
        CType(moLaunch, IOTProcessCallback).DownloadWEBIniFile(bRetry)
    End Sub

    Public Function GetMyCDKeys(ByVal sDalrizaID As String, ByVal sPassword As String, ByRef bAnyNewKey As Boolean, ByRef sName As String, ByRef lCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String) As Boolean Implements IOTSignalWatch.GetMyCDKeys
        ' The CD keys come from the vendor's licence server (the web service's customer lookup).
        bAnyNewKey = False
        Dim oWeb As New VTWeb110.CWebComm
        Dim asCDKeys() As String = Nothing, nNumKeys As Integer
        ' The key list itself is discarded; only its count is used. True means the lookup
        ' succeeded, even when it returned no keys.
        If Not oWeb.GetCustInfo(sDalrizaID, sPassword, lCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys, nNumKeys) Then Return False
        bAnyNewKey = nNumKeys > 0
        Return True
    End Function

    Public Function ProcessKey(ByVal sKey As String, ByRef bNewKey As Boolean) As Boolean Implements IOTSignalWatch.ProcessKey
        ' A licence key is checked by the licence server (the web service's CD-key check).
        Dim asKeys() As String = {sKey}, abValid() As Boolean = Nothing
        Dim oWeb As New VTWeb110.CWebComm
        ' AndAlso stops before indexing when the check fails or returns no array. The key counts
        ' as new only when the call succeeds and abValid(0) is True.
        bNewKey = oWeb.CheckCDKeys(asKeys, 0, abValid) AndAlso Not abValid Is Nothing AndAlso abValid(0)
        Return bNewKey
    End Function

    Public Sub RunAutoMode(ByVal nNumProfiles As Integer, ByRef asProfiles() As String, ByVal nCollectData As IOTSignalWatch.enuCheckState, ByVal nUpdatePortfolio As IOTSignalWatch.enuCheckState, ByVal nAnalyze As IOTSignalWatch.enuCheckState, ByVal nOptionAsNeeded As IOTSignalWatch.enuCheckState) Implements IOTSignalWatch.RunAutoMode
        ' Take passes at most nNumProfiles names: a larger count takes the whole array and zero or
        ' a negative count takes none. The timer tick runs at once so auto mode starts without
        ' waiting for the timer.
        moLaunch.StartAutoMode(asProfiles.Take(nNumProfiles).ToArray())
        CType(moLaunch, IOTProcessCallback).AutoModeTimerTick()
    End Sub

    Public Sub MainWindowDetails(ByRef oWindow As IWindowInfo) Implements IOTSignalWatch.MainWindowDetails
        oWindow = goMainWindow
    End Sub

    Public Sub MainChartDetails(ByRef oWindow As IWindowInfo) Implements IOTSignalWatch.MainChartDetails
        ' With no active chart, the caller gets Nothing in place of window details.
        oWindow = If(ActiveChart() Is Nothing, Nothing, ActiveChart().Window)
    End Sub

    Public Sub CloseOT() Implements IOTSignalWatch.CloseOT
        ' The main window shuts down with the exit method for this kind of shutdown.
        CType(moLaunch.Main, IVTMDIMain).CloseVT(enumShutdownMethod.enuExitOT)
    End Sub

    Public Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean Implements IOTSignalWatch.AddSymbol
        ' The callback takes the symbol type first, a different argument order from this method.
        Return CType(moLaunch, IOTProcessCallback).AddNewSymbol(nSymbolType, sSymbol, sCountry, sExchange)
    End Function

    Public Function OpenProfile(ByVal sProfileName As String, ByVal bBypassQueue As Boolean, ByVal bSuppressWarnings As Boolean) As Boolean Implements IOTSignalWatch.OpenProfile
        ' Only a backslash marks a full path here, unlike ResolvePath and ImportList, which also
        ' accept "/". "Growth" becomes AppPath\PROFILES\Growth.vtp.
        Dim sPath As String = If(sProfileName.Contains("\"), sProfileName, IO.Path.Combine(VelnoMex.modAppUtils.AppPath, "PROFILES", sProfileName & ".vtp"))
        If Not IO.File.Exists(sPath) Then
            ' TL puts the profile name in place of %1. With bSuppressWarnings True, a missing
            ' profile only returns False.
            If Not bSuppressWarnings Then MsgBox(TL("The profile %1 doesn't exist.", sProfileName), MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The profile is opened by its full file path, after the existence check has passed.
        CType(moLaunch, IOTProcessCallback).UpdateProfile(sPath)
        Return True
    End Function

    Public Sub CloseProfile() Implements IOTSignalWatch.CloseProfile
        ' Closing a profile here amounts to closing every chart.
        CloseCharts()
    End Sub

    Public Function SymbolExists(ByVal sSymbol As String) As Boolean Implements IOTSignalWatch.SymbolExists
        Return CType(moLaunch, IOTProcessCallback).frmFocusListSymbolExists(sSymbol, False, "")
    End Function

    Public Function MakeTradeDate(ByVal dDate As Date) As Date Implements IOTSignalWatch.MakeTradeDate
        ' Periodicity and Compression come from the active chart, or from the main globals when
        ' none is active. The same date can therefore snap differently depending on which chart is
        ' active.
        Return goTradePeriodMgr.MakeTradeDate(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, dDate, Periodicity, Compression)
    End Function

    Public Function PrevTradeDate(ByVal dDate As Date) As Date Implements IOTSignalWatch.PrevTradeDate
        ' The date is snapped to a bar first and then moved one bar back. NextTradeDate moves one
        ' bar forward the same way.
        Return goTradePeriodMgr.DateBarsAfter(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, MakeTradeDate(dDate), -1, Periodicity, Compression)
    End Function

    Public Function NextTradeDate(ByVal dDate As Date) As Date Implements IOTSignalWatch.NextTradeDate
        Return goTradePeriodMgr.DateBarsAfter(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, MakeTradeDate(dDate), 1, Periodicity, Compression)
    End Function

    Public Function GetRTField(ByVal sSymbol As String, ByVal nFieldID As ZenveLor.enuField) As String Implements IOTSignalWatch.GetRTField
        ' The same default-country stock lookup as LastDPDate is used. An unknown symbol gives "".
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference(sSymbol, goTradePeriodMgr.DefaultCountry, "", enuSymbolType.enuSymbolTypeStock, Nothing)
        If oData Is Nothing Then Return String.Empty
        ' The result goes into the function name so the reference is freed before the function
        ' returns.
        GetRTField = oData.GetRTFieldString(nFieldID)
        VTProcess110.modMain.goDataServer.FreeReference(oData, Nothing)
    End Function

    Public Sub SetupChart(ByVal sFont As String, ByVal fFontSize As Single, ByVal nChartType As ZenveLor.enuChartType, ByVal nColorScheme As ZenveLor.enuChartColorScheme, ByVal lWidth As Integer, ByVal lHeight As Integer) Implements IOTSignalWatch.SetupChart
        ' The charts opened from outside take this font, style, colours and size.
        For Each oWindow As CChartWindow In moLaunch.Main.Windows.Values
            With oWindow.Chart.Template
                ' The font size is converted to Decimal because the template's Font.Size takes
                ' that type.
                .Font.Name = sFont : .Font.Size = CDec(fFontSize) : .ChartType = nChartType : .ColorScheme = nColorScheme
            End With
            If lWidth > 0 AndAlso lHeight > 0 Then oWindow.Window.MoveIt(oWindow.Window.Left, oWindow.Window.Top, lWidth, lHeight)
            ' Applying the template redraws the main graph with the new font, type and colours.
            oWindow.Chart.ApplyTemplate(True, False, CyraLia.CChartTemplate.enuTemplateUpdate.enuMainGraph)
        Next
    End Sub

    Public Sub AddSignalToChart(ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal dSigDate As Date, ByVal nSignal As ZenveLor.enuSignals) Implements IOTSignalWatch.AddSignalToChart
        ' A signal arrow on the symbol's chart at the date (a drawing of the chart).
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Exit Sub
        Dim oSignal As New VTGraphs110.CDrawSignal
        ' The drawing takes the signal kind and its date. The "real" flag is set True for every
        ' arrow added this way.
        oSignal.SetProperties(VTGraphs110.CDrawSignal.enuSignalProp.enuSignalPropSignal, nSignal)
        oSignal.SetProperties(VTGraphs110.CDrawSignal.enuSignalProp.enuSignalPropDate1, dSigDate)
        oSignal.SetProperties(VTGraphs110.CDrawSignal.enuSignalProp.enuSignalPropReal, True)
        ' The arrow goes into the price plot zone, and Render shows it at once. With no matching
        ' chart nothing is drawn.
        CType(oWindow.Chart, IOTGraphManager).AddGraph(oSignal, enuPCDChartZone.enuChartZonePricePlot)
        oWindow.Render()
    End Sub

    Public Function IsCharted(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTSignalWatch.IsCharted
        ' Country, exchange and type are not compared; symbol and timeframe decide the answer.
        Return Not FindChart(sSymbol, nPeriodicity, nCompression) Is Nothing
    End Function

    Public Sub ReplaceChart(ByVal sSymbol As String, ByVal bRequireInProfile As Boolean, ByVal bAddIfNotInProfile As Boolean) Implements IOTSignalWatch.ReplaceChart
        CType(moLaunch.Main, IVTMDIMain).ReplaceChart(sSymbol, bRequireInProfile, bAddIfNotInProfile)
    End Sub

    Public Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean Implements IOTSignalWatch.CurrentOrderDetails
        ' The best strategy's current trade of the symbol (its signal, entry, advisor and closest stop).
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        ' An unresolved symbol returns False before the Try block, so there is nothing to free.
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
        If oData Is Nothing Then Return False
        ' Finally frees the data reference on every path out, including the early Return False.
        Try
            Dim oDP As CNSDPBase = TryCast(oData.DPObject(nPeriodicity, nCompression), CNSDPBase)
            Dim oStrategy As CStrategyBlockBase = goVote.GetStrategyByUniqueId(goVote.BestStrategy)
            ' A timeframe with no loaded bars, or no strategy found for the best strategy's ID,
            ' returns False and leaves the ByRef outputs as the caller passed them.
            If oDP Is Nothing OrElse oStrategy Is Nothing Then Return False
            Return oStrategy.CurrentOrderDetails(oDP, Nothing, nPeriodicity, nCompression, dSignalDate, dEntryDate, nAdvisor, sClosestStop, fClosestStopLevel, sChartTemplate)
        Finally
            VTProcess110.modMain.goDataServer.FreeReference(oData, Nothing)
        End Try
    End Function

    Public Sub CloseCharts() Implements IOTSignalWatch.CloseCharts
        CType(moLaunch, IOTProcessCallback).CloseAllCharts()
    End Sub

    Public Property Strategy() As String Implements IOTSignalWatch.Strategy
        Get
            Return goVote.BestStrategy
        End Get
        Set(ByVal vValue As String)
            goVote.BestStrategy = vValue
        End Set
    End Property

    ''' <summary>
    ''' Only the first name in the array becomes the selected group. A count of zero clears the
    ''' selection, the same as DisableFLFilter.
    ''' </summary>
    Public Sub EnableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String) Implements IOTSignalWatch.EnableFLFilter
        ' The focus list shows only the groups named (the profiles' lists).
        CType(goWorld, CWorld).SelectedGroup = If(nNumProfiles > 0, asProfiles(0), String.Empty)
    End Sub

    Public Sub DisableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String) Implements IOTSignalWatch.DisableFLFilter
        CType(goWorld, CWorld).SelectedGroup = String.Empty
    End Sub

    Public Sub SetDataService(ByVal sServiceID As String, ByVal sUserName As String, ByVal sPassword As String, ByVal bEndOfDay As Boolean, ByVal bIntraday As Boolean, ByVal bRealtime As Boolean, ByVal nTab As Short) Implements IOTSignalWatch.SetDataService
        ' The data settings take the service and its user (as the data settings window saves them).
        goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_DATA, "RTService", sServiceID)
        goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_DATA, sServiceID & "_Username", sUserName)
        goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_DATA, sServiceID & "_Password", sPassword)
        goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_DATA, "RTService_BatchDownload", bEndOfDay)
        VTProcess110.modMain.goDataServer.InitializeDataFeedSettings()
    End Sub

    Public Sub SetDataSettings(ByVal nOnDemand As IOTSignalWatch.enuCheckState, ByVal nAllowIntraday As IOTSignalWatch.enuCheckState) Implements IOTSignalWatch.SetDataSettings
        If nOnDemand <> IOTSignalWatch.enuCheckState.enuGreyed Then goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_DATA, "omniData_chkDemand", nOnDemand = IOTSignalWatch.enuCheckState.enuChecked)
        If nAllowIntraday <> IOTSignalWatch.enuCheckState.enuGreyed Then goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_DATA, "AllowIntraday", nAllowIntraday = IOTSignalWatch.enuCheckState.enuChecked)
    End Sub

    Public Property FLSort() As String Implements IOTSignalWatch.FLSort
        Get
            Return msFLSort
        End Get
        Set(ByVal vValue As String)
            msFLSort = vValue
        End Set
    End Property

    Public Property FLList() As String Implements IOTSignalWatch.FLList
        Get
            ' Reads and writes the same selected group as EnableFLFilter and DisableFLFilter.
            Return CType(goWorld, CWorld).SelectedGroup
        End Get
        Set(ByVal vValue As String)
            CType(goWorld, CWorld).SelectedGroup = vValue
        End Set
    End Property

    Public Function FLListExists(ByVal sList As String, ByVal bEnabledOnly As Boolean) As Boolean Implements IOTSignalWatch.FLListExists
        ' Only the world's group lookup decides the answer.
        Return goWorld.GroupExists(sList)
    End Function

    ''' <summary>
    ''' For "Tech" this yields SELECT * FROM [FocusList] WHERE [NVIndustry] = 'Tech'. Unlike
    ''' CreateListSymbolsTable, an empty name matches only rows whose group is empty.
    ''' </summary>
    Public Function GetFLQuery(ByVal sList As String) As String Implements IOTSignalWatch.GetFLQuery
        ' The focus list's query of the list (its group's rows).
        Return "SELECT * FROM [FocusList] WHERE [NVIndustry] = '" & SQLFixup(sList) & "'"
    End Function

    Public Sub GetFLLists(ByVal bEnabledOnly As Boolean, ByRef lNumLists As Integer, ByRef asLists() As String) Implements IOTSignalWatch.GetFLLists
        Dim atGroups() As tSymbol = Nothing
        ' The world returns groups as tSymbol records whose sSymbol holds the group name. The
        ' count comes from its return value.
        lNumLists = goWorld.GetAllGroups(atGroups)
        asLists = atGroups.Select(Function(t) t.sSymbol).ToArray()
    End Sub

    Public Sub GetListSymbols(ByVal sList As String, ByVal bFilter As Boolean, ByRef atSymbols() As tSymbol, ByRef nNumSymbols As Integer) Implements IOTSignalWatch.GetListSymbols
        Dim atAll() As tSymbol = Nothing
        goWorld.GetAllSymbols(atAll)
        ' Groups are matched without regard to case, and an empty list name keeps every symbol.
        ' The count is the filtered length, not the world's total.
        atSymbols = atAll.Where(Function(t) Len(sList) = 0 OrElse String.Compare(t.sGroup, sList, True) = 0).ToArray()
        nNumSymbols = atSymbols.Length
    End Sub

    Public Sub GetCurrentSignalsAndPatterns(ByRef atSymbolsLong() As tSymbol, ByRef anSignalsLong() As ZenveLor.enuSignals, ByRef anPatternsLong() As ZenveLor.enuPatternDirection, ByRef asStrategiesLong() As String, ByRef atSymbolsShort() As tSymbol, ByRef anSignalsShort() As ZenveLor.enuSignals, ByRef anPatternsShort() As ZenveLor.enuPatternDirection, ByRef asStrategiesShort() As String, ByRef bUseSecondList As Boolean) Implements IOTSignalWatch.GetCurrentSignalsAndPatterns
        ' The focus list's symbols with a long or short signal of the best strategy in the main
        ' timeframe (the strategy's focus list table; with no best strategy, the one the analysis
        ' writes for all strategies), each with the signal of its code there.
        Dim colLong As New List(Of tSymbol), colShort As New List(Of tSymbol)
        ' The symbol lists and signal lists grow in step, so entry i of each pair belongs to one
        ' symbol.
        Dim colLongSignals As New List(Of enuSignals), colShortSignals As New List(Of enuSignals)
        ' With no best strategy, the signals are read under the name "All Strategies".
        Dim sStrategy As String = If(Len(goVote.BestStrategy) > 0, goVote.BestStrategy, "All Strategies")
        Dim colSignals As Dictionary(Of String, Integer) = CType(goWorld, CWorld).StrategySignals(sStrategy, goGlobals.MainPeriodicity, goGlobals.MainCompression)
        Dim atAll() As tSymbol = Nothing
        ' The upper bound comes from GetAllSymbols' return value, which also fills atAll.
        For nIndex As Integer = 0 To goWorld.GetAllSymbols(atAll) - 1
            Dim nSignal As Integer
            ' A symbol absent from the strategy's signals is skipped and appears in neither list.
            If Not colSignals.TryGetValue(atAll(nIndex).sSymbol, nSignal) Then Continue For
            Dim nEnum As enuSignals = CWorld.SignalOfCode(nSignal)
            ' Long bits are tested first, so a code with both long and short bits counts as long.
            ' A code with neither joins no list.
            If (nEnum And CWorld.LONG_SIGNALS) <> 0 Then
                colLong.Add(atAll(nIndex)) : colLongSignals.Add(nEnum)
            ElseIf (nEnum And CWorld.SHORT_SIGNALS) <> 0 Then
                colShort.Add(atAll(nIndex)) : colShortSignals.Add(nEnum)
            End If
        Next
        atSymbolsLong = colLong.ToArray() : atSymbolsShort = colShort.ToArray()
        anSignalsLong = colLongSignals.ToArray() : anSignalsShort = colShortSignals.ToArray()
        ' No pattern is read for a symbol: each is enuNone.
        anPatternsLong = Enumerable.Repeat(ZenveLor.enuPatternDirection.enuNone, colLong.Count).ToArray() : asStrategiesLong = Enumerable.Repeat(sStrategy, colLong.Count).ToArray()
        ' These arrays have the same length as the symbol arrays, so all four long arrays stay
        ' parallel, and likewise the short ones.
        anPatternsShort = Enumerable.Repeat(ZenveLor.enuPatternDirection.enuNone, colShort.Count).ToArray() : asStrategiesShort = Enumerable.Repeat(sStrategy, colShort.Count).ToArray()
        ' Everything goes into the first pair of lists, so the second list is never used.
        bUseSecondList = False
    End Sub

    Public Function GetProfileTimeframes(ByVal sProfile As String, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Integer, ByRef abAnalysis() As Boolean) As Integer Implements IOTSignalWatch.GetProfileTimeframes
        Dim oProfile As New CProfile
        oProfile.Name = sProfile
        Dim colPeriods As New List(Of CPeriod)
        For nIndex As Integer = 0 To goVote.NumPeriods - 1
            ' Timeframes come only from the open profile's voting periods. Any other profile name
            ' gives zero-length arrays and a count of 0.
            If String.Compare(sProfile, goProfile.Name, True) = 0 Then colPeriods.Add(goVote.Period(nIndex))
        Next
        ReDim anPeriodicity(colPeriods.Count - 1) : ReDim anCompression(colPeriods.Count - 1) : ReDim abAnalysis(colPeriods.Count - 1)
        For nIndex As Integer = 0 To colPeriods.Count - 1
            ' Each timeframe carries its analyze flag. Entry i of the three arrays describes the
            ' same voting period.
            anPeriodicity(nIndex) = colPeriods(nIndex).Periodicity : anCompression(nIndex) = colPeriods(nIndex).Compression : abAnalysis(nIndex) = colPeriods(nIndex).Analyze
        Next
        Return colPeriods.Count
    End Function

    Public Function GetProfileEnabledStrategies(ByVal sProfile As String) As String() Implements IOTSignalWatch.GetProfileEnabledStrategies
        ' Only the open profile's strategies can be read. Other names get an empty array rather
        ' than Nothing.
        If String.Compare(sProfile, goProfile.Name, True) <> 0 Then Return New String() {}
        Return goProfile.GetEnabledStrategies()
    End Function

    Public Function GetProfileLists(ByVal sProfile As String) As String() Implements IOTSignalWatch.GetProfileLists
        ' Other profiles get an empty array. The open profile gets every focus list group, the
        ' same as GetFLLists.
        If String.Compare(sProfile, goProfile.Name, True) <> 0 Then Return New String() {}
        Dim lNum As Integer, asLists() As String = Nothing
        GetFLLists(False, lNum, asLists)
        Return asLists
    End Function

    Public Function InList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean Implements IOTSignalWatch.InList
        Dim atSymbols() As tSymbol = Nothing, nNum As Integer
        GetListSymbols(sListName, False, atSymbols, nNum)
        ' Only the symbol is compared, without regard to case. An empty list name searches every
        ' symbol.
        Return atSymbols.Any(Function(t) String.Compare(t.sSymbol, sSymbol, True) = 0)
    End Function

    Public Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean Implements IOTSignalWatch.GetSymbolInfo
        ' The loader for the default data source supplies the information. No loader available
        ' means False.
        Dim oLoadSave As INSLoadSave = CType(moLaunch, IOTProcessCallback).GetLoadSave(CType(moLaunch, IOTProcessCallback).GetDefaultDataSource(), "")
        Return Not oLoadSave Is Nothing AndAlso oLoadSave.GetSymbolInfo("", sSymbol, tSymbolInfo)
    End Function

    Public Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.AddGraph
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Return False
        ' Every graph added this way goes into the price plot zone. Render makes it visible at
        ' once.
        CType(oWindow.Chart, IOTGraphManager).AddGraph(oGraph, enuPCDChartZone.enuChartZonePricePlot)
        oWindow.Render()
        Return True
    End Function

    Public Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.ChangeGraph
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Return False
        ' The chart is told the graph changed so it can redraw it. Render follows, as for adding
        ' and deleting.
        CType(oWindow.Chart, IOTGraphNotify).NotifyGraphChanged(oGraph)
        oWindow.Render()
        Return True
    End Function

    Public Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.DeleteGraph
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Return False
        CType(oWindow.Chart, IOTGraphManager).DeleteGraph(oGraph)
        oWindow.Render()
        Return True
    End Function

    Public Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nGraphType As ZenveLor.enuGraphType, ByVal nTag As Integer) As IOTGraph Implements IOTSignalWatch.GetGraph
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Return Nothing
        ' The graph is found by type and tag on the matching chart. No chart means Nothing.
        Return oWindow.Chart.GetGraph(nGraphType, nTag)
    End Function

    Public Function SelectGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.SelectGraph
        Dim oWindow As CChartWindow = FindChart(sSymbol, nPeriodicity, nCompression)
        If oWindow Is Nothing Then Return False
        ' Selection is a flag on the graph object itself, and Render then shows it as selected.
        oGraph.Selected = True
        oWindow.Render()
        Return True
    End Function

    Public Sub RemoveAllSymbols() Implements IOTSignalWatch.RemoveAllSymbols
        ' Every focus list row is deleted from the profile's database. The world is then rebuilt
        ' so the program stops listing the symbols.
        goGlobals.gdbProfile.Execute("DELETE FROM [FocusList]")
        goWorld.UpdateWorld(True)
    End Sub

    Public Function ImportMySymbols(ByVal sProfile As String) As Boolean Implements IOTSignalWatch.ImportMySymbols
        ' An empty list name imports every group's symbols.
        Return ImportList(sProfile, String.Empty)
    End Function

    Public Function ImportList(ByVal sProfile As String, ByVal sListName As String) As Boolean Implements IOTSignalWatch.ImportList
        ' The symbols of another profile (of one of its groups, or all) join this one.
        Dim sPath As String = If(sProfile.Contains("\") OrElse sProfile.Contains("/"), sProfile, IO.Path.Combine(VelnoMex.modAppUtils.AppPath, "PROFILES", sProfile & ".vtp"))
        ' The file is checked before it is opened. A profile that fails the check imports nothing
        ' and returns False.
        If Not CType(moLaunch, IOTProcessCallback).ValidProfileToImport(sPath, False) Then Return False
        Dim oDB As DAO.Database = modUtility.goDBEngine().OpenDatabase(sPath)
        Dim rs As DAO.Recordset = oDB.OpenRecordset("SELECT * FROM [FocusList]")
        Dim bGroupAdded, bExists As Boolean
        Do While Not rs.EOF
            ' Appending "" turns a null field into an empty string. Group names are compared
            ' without regard to case.
            If Len(sListName) = 0 OrElse String.Compare(CStr(rs.Fields("NVIndustry").Value & ""), sListName, True) = 0 Then
                ' The symbol field is passed both as the symbol and in a second argument. The
                ' ByRef flags report whether a group was added and whether the symbol already
                ' existed.
                goWorld.AddSymbol(CStr(rs.Fields("Symbol").Value), CStr(rs.Fields("Country").Value & ""), CStr(rs.Fields("ExchangeName").Value & ""), CInt(rs.Fields("Type").Value), CStr(rs.Fields("Name").Value & ""), CStr(rs.Fields("Symbol").Value), CStr(rs.Fields("NVIndustry").Value & ""), 0, CStr(rs.Fields("DataSource").Value & ""), CStr(rs.Fields("DataPath").Value & ""), bGroupAdded, bExists, False)
            End If
            rs.MoveNext()
        Loop
        ' The recordset is closed before the database that owns it.
        rs.Close()
        oDB.Close()
        ' The world is rebuilt once after every row, not after each added symbol.
        goWorld.UpdateWorld(True)
        Return True
    End Function

    Public Function SendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean) As Boolean Implements IOTSignalWatch.SendEmail
        ' Mailed by the vendor's web service.
        Dim oWeb As New VTWeb110.CWebComm
        Return oWeb.SendEMail(nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority)
    End Function

    Public Function GetParameterList() As ZenveLor.CSFData Implements IOTSignalWatch.GetParameterList
        ' The best strategy's parameters (the voting engine's).
        Dim colParameters As New SortedList
        ' The best strategy's parameters fill the SortedList, which then becomes the CSFData
        ' payload.
        goVote.GetStrategyByUniqueId(goVote.BestStrategy).GetParameterList(colParameters)
        Dim oData As New CSFData
        oData.SetParameterData(colParameters)
        Return oData
    End Function

    Public Sub SetParameters(ByVal oData As ZenveLor.CSFData) Implements IOTSignalWatch.SetParameters
        ' Parameters always go to the best strategy, whichever strategy the data was read from.
        goVote.GetStrategyByUniqueId(goVote.BestStrategy).SetParameters(oData.GetParameterData())
    End Sub

    Public Sub SaveStrategy(ByVal sStrategy As String) Implements IOTSignalWatch.SaveStrategy
        ' The strategy is looked up by its unique ID and saves its settings under that same ID.
        goVote.GetStrategyByUniqueId(sStrategy).SaveSettings(sStrategy, True)
    End Sub

    Public Function GetPerformanceDetailReport(ByVal sStrategy As String) As ZenveLor.CSFData Implements IOTSignalWatch.GetPerformanceDetailReport
        ' The strategy's parameters with its description and test settings as the report.
        Dim oStrategy As CStrategyBlockBase = goVote.GetStrategyByUniqueId(sStrategy)
        Dim colParameters As New SortedList, colReport As New SortedList
        oStrategy.GetParameterList(colParameters)
        ' The report holds three entries: description, settings date and symbol. The parameters
        ' travel separately as parameter data.
        colReport("Description") = oStrategy.Description()
        colReport("SettingsDate") = oStrategy.SettingsDate
        colReport("Symbol") = oStrategy.Symbol
        Dim oData As New CSFData
        oData.SetParameterData(colParameters)
        oData.SetReportData(colReport)
        Return oData
    End Function
#End Region

#Region "The brokerage engine's notifications, handed on to the subscribers"
    ''' <summary>
    ''' One Name answers for all six notify interfaces the engine sees this object through.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IAlertNotify.Name, IFulcrumNotify.Name, IOrderEventsNotify.Name, IPositionEventsNotify.Name, IOrderNotificationEventsNotify.Name, IBrokerEventsNotify.Name
        Get
            Return "SignalWatch"
        End Get
    End Property

    Public Sub AlertFired(ByVal oAlert As IAlert) Implements IAlertNotify.AlertFired
        ' Each relay copies the values to a list first, so a subscriber that unsubscribes mid-loop
        ' doesn't change the dictionary being walked.
        For Each oNotify As IAlertNotify In mcolAlertNotify.Values.ToList() : oNotify.AlertFired(oAlert) : Next
    End Sub

    Public Sub FulcrumFired(ByVal oFulcrum As IFulcrum) Implements IFulcrumNotify.FulcrumFired
        For Each oNotify As IFulcrumNotify In mcolFulcrumNotify.Values.ToList() : oNotify.FulcrumFired(oFulcrum) : Next
    End Sub

    Public Sub OrderSubmitted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderSubmitted
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderSubmitted(oOrder) : Next
    End Sub

    Public Sub OrderAcknowledged(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderAcknowledged
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderAcknowledged(oOrder) : Next
    End Sub

    Public Sub OrderExecuted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuted
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderExecuted(oOrder) : Next
        ' After the subscribers, the chart of the executed order's symbol reloads to show the
        ' fill.
        CType(moLaunch, IOTProcessCallback).ChartBookReload(False, oOrder.Symbol)
    End Sub

    Public Sub OrderExecuting(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuting
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderExecuting(oOrder) : Next
    End Sub

    Public Sub OrderReplacePlaced(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplacePlaced
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderReplacePlaced(oOrder) : Next
    End Sub

    Public Sub OrderReplaceRejected(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplaceRejected
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderReplaceRejected(oOrder) : Next
    End Sub

    Public Sub OrderRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderRemoved
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderRemoved(oOrder) : Next
    End Sub

    Public Sub OrderSubmissionError(ByVal oOrder As IOrder, ByVal sError As String) Implements IOrderEventsNotify.OrderSubmissionError
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderSubmissionError(oOrder, sError) : Next
    End Sub

    Public Sub OrderHistoryAdded(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryAdded
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderHistoryAdded(oOrder) : Next
    End Sub

    Public Sub OrderHistoryRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryRemoved
        For Each oNotify As IOrderEventsNotify In mcolOrderNotify.Values.ToList() : oNotify.OrderHistoryRemoved(oOrder) : Next
    End Sub

    Public Sub PositionAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionAdded
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionAdded(oPosition) : Next
    End Sub

    Public Sub PositionRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionRemoved
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionRemoved(oPosition) : Next
    End Sub

    Public Sub PositionUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionUpdated
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionUpdated(oPosition) : Next
    End Sub

    Public Sub PositionUpdatedPL(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionUpdatedPL
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionUpdatedPL(oPosition) : Next
    End Sub

    Public Sub PositionHistoryAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryAdded
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionHistoryAdded(oPosition) : Next
    End Sub

    Public Sub PositionHistoryRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryRemoved
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionHistoryRemoved(oPosition) : Next
    End Sub

    Public Sub PositionHistoryUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryUpdated
        For Each oNotify As IPositionEventsNotify In mcolPositionNotify.Values.ToList() : oNotify.PositionHistoryUpdated(oPosition) : Next
    End Sub

    ''' <summary>Order notifications (the brokerage's confirmations) open its notification window.</summary>
    Public Sub OrderNotificationSubmitted(ByVal oOrder As IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationSubmitted
        ' A submitted confirmation only opens the notification window and is not passed to order
        ' subscribers.
        NotificationsAlert(True)
    End Sub

    Public Sub OrderNotificationAcknowledged(ByVal oOrder As IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationAcknowledged
        ' The other confirmations are relayed through the ordinary order methods, so order
        ' subscribers receive them like engine order events.
        OrderAcknowledged(oOrder)
    End Sub

    Public Sub OrderNotificationRemoved(ByVal oOrder As IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationRemoved
        OrderRemoved(oOrder)
    End Sub

    Public Sub OrderNotificationHistoryAdded(ByVal oOrder As IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationHistoryAdded
        OrderHistoryAdded(oOrder)
    End Sub

    Public Sub OrderNotificationHistoryDeleted(ByVal oOrder As IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationHistoryDeleted
        ' A deleted history confirmation is relayed as OrderHistoryRemoved.
        OrderHistoryRemoved(oOrder)
    End Sub

    Public Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.OnLogon
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList() : oNotify.OnLogon(sBroker, bSucceeded) : Next
    End Sub

    Public Sub OnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnConnect
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList() : oNotify.OnConnect(sBroker) : Next
    End Sub

    Public Sub OnDisconnect(ByVal sBroker As String, ByVal bAutoReconnect As Boolean) Implements IBrokerEventsNotify.OnDisconnect
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList() : oNotify.OnDisconnect(sBroker, bAutoReconnect) : Next
    End Sub

    Public Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.QuotesOnLogon
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList() : oNotify.QuotesOnLogon(sBroker, bSucceeded) : Next
    End Sub

    Public Sub QuotesOnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnConnect
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList() : oNotify.QuotesOnConnect(sBroker) : Next
    End Sub

    Public Sub QuotesOnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnDisconnect
        For Each oNotify As IBrokerEventsNotify In mcolBrokerNotify.Values.ToList() : oNotify.QuotesOnDisconnect(sBroker) : Next
    End Sub

    ''' <summary>A symbol's new vote reaches the analysis subscribers.</summary>
    Friend Sub NotifyVote(ByVal tSymbol As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nSignal As Integer, ByVal nPreviousSignal As Integer)
        ' Only analysis subscribers are called. Each gets the open profile's name and the best
        ' strategy with the vote.
        For Each oNotify As INSAnalyzeNotify In mcolAnalyzeNotify.Values.ToList()
            ' The signal and previous signal go into several arguments, with 0 in two of them. The
            ' last two arguments are the signs cast to enuSignals: a signal of 3 gives 1, -2 gives
            ' -1, and 0 stays 0.
            oNotify.NotifyVote(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, nPeriodicity, nCompression, goProfile.Name, goVote.BestStrategy,
                               nSignal, 0, nPreviousSignal, 0, nSignal, nPreviousSignal, CType(Math.Sign(nSignal), enuSignals), CType(Math.Sign(nPreviousSignal), enuSignals))
        Next
    End Sub
#End Region
End Class
