' Implements the process layer's callback on CVTLaunch, turning its requests into work for the
' program's own objects. Data sources map to loaders that are created once and then cached.
' LoadOTDataNET uses them to fill the voting engine's data objects. Data-server requests wait in
' mcolDataItems until the main window's command timer calls ProcessDataItems, while symbol
' analyses go straight to moMain's symbol queue. Chart, focus-list and menu requests are passed to
' moMain and its chart windows, and most of them do nothing while moMain is Nothing. mdChartDate
' is shared by several methods, and the automatic mode needs StartAutoMode first, then repeated
' AutoModeTimerTick calls until its profile queue is empty.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports VTProcess110
Imports VTLoadSave110

''' <summary>
''' The process layer's callback (goOTProcessCallback): the data and analysis requests it queues
''' for the program's timers, the symbols it resolves, the data sources it loads from, and what it
''' asks of the main window and its charts.
''' </summary>
Partial Public Class CVTLaunch
    Implements IOTProcessCallback

    ''' <summary>The data sources the program reads bars from, by name.</summary>
    Private Shared ReadOnly masDataSources() As String = {"Dalriza", "OmniData", "CSV", "TC2000", "AIQ", "MetaStock", "CSI"}
    ''' <summary>
    ''' Cache of loaders filled only by GetLoadSave, keyed without regard to case, so "CSV" and
    ''' "csv" share one initialised instance for the life of this object.
    ''' </summary>
    Private ReadOnly mcolLoadSave As New Dictionary(Of String, INSLoadSave)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The data server's requests (open a symbol's handle, its bars, a reload), run by the command timer.</summary>
    Private ReadOnly mcolDataItems As New Queue(Of CDataItem)
    ''' <summary>
    ''' True from StartAutoMode while profiles remain; AutoModeTimerTick and AutoModeTimerFormClosed
    ''' clear it.
    ''' </summary>
    Private mbAutoMode As Boolean
    ''' <summary>
    ''' Full profile paths waiting for the automatic mode, dequeued one per AutoModeTimerTick.
    ''' </summary>
    Private ReadOnly mcolAutoModeProfiles As New Queue(Of String)
    ''' <summary>
    ''' Written by SetDataValuesWindow, frmFocusListDateOfSignals and the ChartDate setter, and read
    ''' by UpdateChartDate, where the default Date.MinValue means no date is pushed to the charts.
    ''' </summary>
    Private mdChartDate As Date
    ''' <summary>
    ''' Backing value of ChartDays; nothing here reads it except that property.
    ''' </summary>
    Private mnChartDays As Integer = 365
    ''' <summary>
    ''' Backing value of FLVisible, whose setter also mirrors it into the main window's menu check.
    ''' </summary>
    Private mbFLVisible As Boolean = True

    ''' <summary>
    ''' One queued data-server request, built in CmdRequestAddDataItem and consumed by RunDataItem,
    ''' which reads only the fields its nCommand uses.
    ''' </summary>
    Private Class CDataItem
        ''' <summary>
        ''' Selects the branch in RunDataItem; values it has no branch for are logged and dropped.
        ''' </summary>
        Friend nCommand As enuCommandId
        Friend oData As CRTData
        Friend nPeriodicity As enuPeriodicity
        Friend nCompression As Short
        ''' <summary>
        ''' Used only by enuRequestData, together with nNumRecs, nPeriodicity and nCompression.
        ''' </summary>
        Friend dStartDate, dEndDate As Date
        Friend nNumRecs As Integer
        ''' <summary>
        ''' Passed to ReloadData by enuSymbolReloadData; enuDownloadDataForSymbol reloads with both
        ''' False instead.
        ''' </summary>
        Friend bDeleteData, bDownloadData As Boolean
    End Class

#Region "Data sources"
    ''' <summary>One loader a data source, made and initialised on first use.</summary>
    Public Function GetLoadSave(ByVal sDataSource As String, ByVal sDataPath As String) As INSLoadSave Implements IOTProcessCallback.GetLoadSave
        ' An empty name falls back to the default source, so a symbol with no recorded source
        ' still gets a loader.
        If Len(sDataSource) = 0 Then sDataSource = "Dalriza"
        Dim oLoadSave As INSLoadSave = Nothing
        ' A cache hit returns the same instance, so Initialize runs at most once per name.
        If mcolLoadSave.TryGetValue(sDataSource, oLoadSave) Then Return oLoadSave
        ' The match uses LCase, so any casing of a listed name works; a name not listed returns
        ' Nothing and is not cached, so each later call tries again.
        Select Case LCase(sDataSource)
            Case "dalriza" : oLoadSave = New CLSDalriza
            Case "omnidata" : oLoadSave = New QuariVex.CLSNSData
            Case "csv" : oLoadSave = New CLSCSV
            Case "tc2000" : oLoadSave = New CLSTC2000
            Case "aiq" : oLoadSave = New CLSAIQ
            Case "metastock" : oLoadSave = New CLSMetaStock
            Case "csi" : oLoadSave = New CLSCSI
            Case Else : Return Nothing
        End Select
        ' Initialize runs before the loader is stored; if it throws, nothing is cached and the
        ' exception reaches the caller.
        oLoadSave.Initialize()
        mcolLoadSave(sDataSource) = oLoadSave
        Return oLoadSave
    End Function

    ''' <summary>
    ''' Returns the names GetLoadSave accepts, in the order of masDataSources.
    ''' </summary>
    Public Function GetLoadSaveDataSources() As String() Implements IOTProcessCallback.GetLoadSaveDataSources
        ' A clone is returned because ReadOnly protects only the array reference, not its
        ' elements; a caller editing the result cannot change the shared list.
        Return CType(masDataSources.Clone(), String())
    End Function

    ''' <summary>The OmniData store when the data settings' service is OmniData with its batch download, else the program's own store (a live feed's symbols are Dalriza's, as CUtility.GetDataSourceId and CProfile.CheckSymbolsDataSource name them).</summary>
    Public Function GetDefaultDataSource() As String Implements IOTProcessCallback.GetDefaultDataSource
        ' An empty service name never matches, so the default store is chosen.
        Dim sService As String = goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService", "")
        ' Example: RTService "OMNIDATA" (the compare ignores case) with RTService_BatchDownload
        ' True gives "OmniData"; the same service with the flag False gives the default store.
        If String.Compare(sService, "omniData", True) = 0 AndAlso goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService_BatchDownload", False) Then Return "OmniData"
        Return "Dalriza"
    End Function

    ''' <summary>The data settings' service and the user signed in to it.</summary>
    Public Sub GetLoginInfo(ByRef sService As String, ByRef sUserName As String, ByRef sPassword As String, ByRef sLibrary As String, ByRef sProgID As String, ByRef sDatafeedName As String, ByRef sHostName As String, ByRef nTimeout As Short) Implements IOTProcessCallback.GetLoginInfo
        ' The service name prefixes every other key, so a service X is read from X_Username,
        ' X_Password, X_Library and so on; an unset service becomes "None".
        sService = goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService", "None")
        sUserName = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Username", "")
        sPassword = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Password", "")
        ' The feed name is the service name itself, not a separate setting.
        sDatafeedName = sService
        sLibrary = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Library", "")
        ' The plugin lookup is the fallback ProgID, but as an argument it is evaluated on every
        ' call, even when X_ProgID is present.
        sProgID = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_ProgID", New VelnoMex.CPlugins().ObjectRT(sService))
        sHostName = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Host", "")
        ' The timeout defaults to 30; CShort throws OverflowException if the stored value is
        ' outside the Short range.
        nTimeout = CShort(goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Timeout", 30))
    End Sub

    Public Function IsIntraDayData() As Boolean Implements IOTProcessCallback.IsIntraDayData
        ' False while no data server exists, so early callers treat the data as end-of-day.
        Return Not modMain.goDataServer Is Nothing AndAlso modMain.goDataServer.IsIntradayDataFeed()
    End Function

    ''' <summary>
    ''' The symbol's bars of a timeframe from its data source, in a data object of the voting
    ''' engine's (the end-of-day load of the process layer).
    ''' </summary>
    Public Function LoadOTDataNET(ByVal oSymbol As INSSymbol, ByVal dMarketDate As Date, ByVal nDataType As enuSymbolType, ByVal oPeriod As IPeriod, ByRef bAdjustNumRec As Boolean, ByRef dStartDate As Date) As IOTDP Implements IOTProcessCallback.LoadOTDataNET
        ' LoadOTDataNET resolves the symbol's source and path, loads the bars through the cached
        ' loader and wraps them in a voting-engine CDP.
        Dim sDataSource As String = String.Empty, sDataPath As String = String.Empty
        ' goWorld must be a CWorld, or the cast throws; the source and path come back through the
        ' ByRef arguments.
        CType(goWorld, CWorld).GetDataSource(oSymbol.Symbol, sDataSource, sDataPath)
        Dim oLoadSave As INSLoadSave = GetLoadSave(sDataSource, sDataPath)
        ' An unknown source yields Nothing, which LoadOTData turns into a count of 0.
        If oLoadSave Is Nothing Then Return Nothing
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing, afOpenInt() As Single = Nothing
        Dim dUpdated, dRequested As Date
        ' Asks for at most 100000 records; the loader fills the arrays ByRef and returns the
        ' number of bars, with index 0 the first bar.
        Dim nNumRec As Integer = oLoadSave.LoadData(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, nDataType, sDataPath, goWorld.ProfileMode, 100000, dMarketDate,
                                                    oPeriod.Periodicity, oPeriod.Compression, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dUpdated, dRequested)
        Dim oDP As New VTVotingEngine110.CDP
        Dim oCPeriod As New CPeriod(oPeriod.Periodicity, oPeriod.Compression)
        ' The data object is created and initialised even when no bars came back, so a known
        ' source with no data gives an empty CDP, not Nothing.
        oDP.Initialize(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, nDataType, 0, oCPeriod, goTradePeriodMgr.GetReference(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oPeriod.Periodicity, oPeriod.Compression), moDPMgr, Nothing, Nothing, True)
        ' Bars are added only when some were loaded; the ninth argument is True for every symbol
        ' type except forex.
        If nNumRec > 0 Then oDP.AddBarsToDP(nNumRec, afOpen, afHigh, afLow, afClose, afVolume, adDate, afOpenInt, nDataType <> enuSymbolType.enuSymbolTypeForex, False)
        ' bAdjustNumRec is always cleared, while dStartDate changes only when bars exist and
        ' otherwise keeps the caller's value.
        bAdjustNumRec = False
        If nNumRec > 0 Then dStartDate = adDate(0)
        Return oDP
    End Function

    ''' <summary>The number of daily bars the symbol's data source holds for the timeframe.</summary>
    Public Function LoadOTData(ByVal oSymbol As INSSymbol, ByVal dMarketDate As Date, ByVal nDataType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements IOTProcessCallback.LoadOTData
        Dim bAdjust As Boolean, dStart As Date
        ' The adjust flag and start date from LoadOTDataNET are discarded; only the bar count is
        ' returned.
        Dim oDP As IOTDP = LoadOTDataNET(oSymbol, dMarketDate, nDataType, New CPeriod(nPeriodicity, nCompression), bAdjust, dStart)
        Return If(oDP Is Nothing, 0, oDP.NumRec)
    End Function
#End Region

#Region "Symbols"
    ''' <summary>
    ''' A symbol as the profile, then the symbols database, knows it; a stock of the default
    ''' exchange when neither does (as a data vendor's symbol is taken). tDPSymbol is the symbol
    ''' the data is loaded by (the same here).
    ''' </summary>
    Public Function ResolveSymbolEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByRef tSymbol As tSymbol) As Boolean Implements IOTProcessCallback.ResolveSymbolEx
        Dim sBase As String = String.Empty, sName As String = String.Empty, sGroup As String = String.Empty
        Dim sFoundCountry As String = String.Empty, sFoundExchange As String = String.Empty, nFoundType As enuSymbolType = enuSymbolType.enuSymbolTypeInvalid
        ' Trimmed and upper-cased before any lookup, so " msft " resolves as "MSFT".
        sSymbol = UCase(Trim(sSymbol))
        ' tSymbol is reset before the empty check, so a False return leaves the caller with a
        ' fresh, empty value.
        tSymbol = New tSymbol
        If Len(sSymbol) = 0 Then Return False
        ' Lookup order: the profile (the only source of sGroup), then the symbols database, then a
        ' default. The first two branches are empty because their lookups fill the found fields
        ' through ByRef.
        If Not goWorld Is Nothing AndAlso goWorld.FindSymbolEx(sSymbol, sBase, sName, sFoundCountry, sFoundExchange, sGroup, nFoundType) Then
        ElseIf Not goGlobals.gdbSymbols Is Nothing AndAlso New CSymbol().LookupDBSymbol(sSymbol, sFoundCountry, sFoundExchange, nFoundType, sName, True) Then
        ElseIf nSymbolType <= enuSymbolType.enuSymbolTypeStock Then
            ' A given country or exchange wins; an empty one takes the trade period manager's
            ' default.
            sFoundCountry = If(Len(sCountry) > 0, sCountry, goTradePeriodMgr.DefaultCountry)
            sFoundExchange = If(Len(sExchange) > 0, sExchange, goTradePeriodMgr.DefaultExchange)
            nFoundType = enuSymbolType.enuSymbolTypeStock
            sName = sSymbol
        Else
            ' Any other type that neither store knows fails, leaving both ByRef results empty.
            Return False
        End If
        With tSymbol
            .sSymbol = sSymbol : .sDisplaySymbol = goGlobals.DisplaySymbol(sSymbol) : .sName = sName
            .sCountry = sFoundCountry : .sExchange = sFoundExchange : .nSymbolType = nFoundType : .sGroup = sGroup
        End With
        ' The data symbol gets exactly the resolved values; nothing here maps a symbol to a
        ' different data symbol.
        tDPSymbol = tSymbol
        Return True
    End Function

    ''' <summary>A group trader's group symbol (its class, and the symbol it is measured against: none here).</summary>
    Public Function IsGroupSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef nSymbolClass As enuSymbolClass, ByRef sCorrSymbol As String) As Boolean Implements IOTProcessCallback.IsGroupSymbol
        ' A symbol counts as a group if its type says so or the profile has a group of that name;
        ' for example, type Stock named like an existing group still counts.
        Dim bGroup As Boolean = nSymbolType = enuSymbolType.enuSymbolTypeGroup OrElse (Not goWorld Is Nothing AndAlso goWorld.GroupExists(sSymbol))
        nSymbolClass = If(bGroup, enuSymbolClass.enuGroup, enuSymbolClass.enuDefault)
        ' No correlation symbol is ever supplied.
        sCorrSymbol = String.Empty
        Return bGroup
    End Function

    ''' <summary>
    ''' The signals of a group's symbols in a strategy and timeframe, from the focus list's table of
    ''' that strategy: the symbols with a long signal less those with a short one.
    ''' </summary>
    Public Sub CalculateGroupStatisticsPC(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nSymbolClass As enuSymbolClass, ByVal sCorrSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sStrategy As String, ByVal bUpdateFL As Boolean, ByRef tSettings As TypeGroupTraderSettings, ByRef stats As TSTATS) Implements IOTProcessCallback.CalculateGroupStatisticsPC
        ' stats.sig is added to, not reset, so the caller's starting value carries into the
        ' result.
        stats.sStrategy = sStrategy
        ' Maps each symbol to its signal code for this strategy and timeframe.
        Dim colSignals As Dictionary(Of String, Integer) = CType(goWorld, CWorld).StrategySignals(sStrategy, nPeriodicity, nCompression)
        Dim atSymbols() As tSymbol = Nothing
        ' GetAllSymbols fills the array and returns the count; with zero symbols the loop does not
        ' run.
        For nIndex As Integer = 0 To goWorld.GetAllSymbols(atSymbols) - 1
            Dim nSignal As Integer
            ' Members of other groups (group names compared without case) and symbols without a
            ' signal entry are skipped.
            If String.Compare(atSymbols(nIndex).sGroup, sSymbol, True) <> 0 OrElse Not colSignals.TryGetValue(atSymbols(nIndex).sSymbol, nSignal) Then Continue For
            Dim nEnum As enuSignals = CWorld.SignalOfCode(nSignal)
            ' Example: three members long and one short give sig +2. A code whose flags fall in
            ' both masks adds one and takes one away, netting zero.
            If (nEnum And CWorld.LONG_SIGNALS) <> 0 Then stats.sig += 1
            If (nEnum And CWorld.SHORT_SIGNALS) <> 0 Then stats.sig -= 1
        Next
    End Sub

    ''' <summary>
    ''' Adds a symbol to the profile after resolving it; on success the ByRef arguments hold the
    ''' normalised symbol and the defaulted country and exchange.
    ''' </summary>
    Public Function AddNewSymbol(ByVal nSymbolType As enuSymbolType, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String) As Boolean Implements IOTProcessCallback.AddNewSymbol
        Dim tDP, tSymbol As tSymbol
        ' Resolution failure (empty symbol, or an unknown non-stock type) leaves the profile and
        ' the arguments unchanged.
        If Not ResolveSymbolEx(sSymbol, sCountry, sExchange, nSymbolType, tDP, tSymbol) Then Return False
        sSymbol = tSymbol.sSymbol : sCountry = tSymbol.sCountry : sExchange = tSymbol.sExchange
        CType(goWorld, CWorld).AddToProfile(tSymbol)
        Return True
    End Function

    ''' <summary>An option joins the focus list (the selected group's, or the group named).</summary>
    Public Function AddOptionSymbolToFocusList(ByVal sSymbol As String, ByVal bAddOptionToSelectedGroup As Boolean, ByVal sGroup As String) As Boolean Implements IOTProcessCallback.AddOptionSymbolToFocusList
        Dim bGroupAdded, bExists As Boolean
        ' The selected group replaces sGroup only when asked; otherwise the named group is used as
        ' given.
        If bAddOptionToSelectedGroup Then sGroup = CType(goWorld, CWorld).SelectedGroup
        ' The option gets the default country and the "OPRA" exchange, its symbol as both base and
        ' name, and the data source from GetDefaultDataSource.
        Return goWorld.AddSymbol(sSymbol, goTradePeriodMgr.DefaultCountry, "OPRA", enuSymbolType.enuSymbolTypeOption, sSymbol, sSymbol, sGroup, 0, GetDefaultDataSource(), "", bGroupAdded, bExists, True)
    End Function

    ''' <summary>The focus list is always the profile's own, editable list.</summary>
    Public Function CheckConvertCurrentListToEditableList() As Boolean Implements IOTProcessCallback.CheckConvertCurrentListToEditableList
        ' Only reports the list's state; no conversion is done here.
        Return goWorld.IsSymbolsListEditable()
    End Function

    ''' <summary>A symbol list file (.vtp map, profile) whose symbols the focus list takes.</summary>
    Public Function ImportSymbols(ByVal sPath As String, ByVal nImportList As enuScanList, ByVal sListID As String) As Boolean Implements IOTProcessCallback.ImportSymbols
        ' The check also alerts the user, so a refused path shows a message before False is
        ' returned.
        If Not ValidProfileToImport(sPath, True) Then Return False
        Return moSignalWatch.ImportList(sPath, sListID)
    End Function

    ''' <summary>
    ''' A list may be imported only if the file exists and is not the open profile's own database.
    ''' </summary>
    Public Function ValidProfileToImport(ByVal sPath As String, ByVal bAlertUI As Boolean) As Boolean Implements IOTProcessCallback.ValidProfileToImport
        ' AndAlso means GetFullPath runs only on an existing file; full paths are compared without
        ' case, so a relative path to the open database is still refused.
        Dim bValid As Boolean = File.Exists(sPath) AndAlso String.Compare(Path.GetFullPath(sPath), Path.GetFullPath(goProfile.ProfileDatabase), True) <> 0
        If Not bValid AndAlso bAlertUI Then MsgBox(TL("%1 can't be imported.", sPath), MsgBoxStyle.Exclamation)
        Return bValid
    End Function
#End Region

#Region "The queues"
    ''' <summary>
    ''' Forwards a command to the main window's queue, subject to the exit rule.
    ''' </summary>
    Public Sub CmdRequest(ByVal nCmd As enuCommandId, ByVal vtData As Object, ByVal nRequire As enuProcessRequire) Implements IOTProcessCallback.CmdRequest
        If moMain Is Nothing Then Exit Sub
        ' While the program exits, only requests carrying AllowDuringExiting get through;
        ' everything else is dropped silently.
        If goGlobals.gbExit AndAlso (nRequire And enuProcessRequire.AllowDuringExiting) = 0 Then Exit Sub
        moMain.QueueCommand(nCmd, vtData)
    End Sub

    Public Sub CmdRequestAddSymbolToAnalyze(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass) Implements IOTProcessCallback.CmdRequestAddSymbolToAnalyze
        ' Same as the Ex form, but with the program's main timeframe.
        CmdRequestAddSymbolToAnalyzeEx(sList, sGroup, sSymbol, sCountry, sExchange, nSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression, nCommand, nPriority, nRequires, nTrainingPass)
    End Sub

    ''' <summary>
    ''' Builds a bare tSymbol from the arguments, with no resolution, and hands it to the main
    ''' window's symbol queue.
    ''' </summary>
    Public Sub CmdRequestAddSymbolToAnalyzeEx(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass) Implements IOTProcessCallback.CmdRequestAddSymbolToAnalyzeEx
        ' Without a main window the request is dropped silently.
        If moMain Is Nothing Then Exit Sub
        Dim tSymbol As New tSymbol
        tSymbol.sSymbol = sSymbol : tSymbol.sCountry = sCountry : tSymbol.sExchange = sExchange : tSymbol.nSymbolType = nSymbolType : tSymbol.sGroup = sGroup
        moMain.QueueSymbol(tSymbol, nPeriodicity, nCompression, nCommand)
    End Sub

    ''' <summary>A symbol's analysis of a timeframe is queued (its charts take the new signals).</summary>
    Public Sub QueueAnalysis(ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTProcessCallback.QueueAnalysis
        ' Queued with empty list and group names and a priority chosen by chart visibility.
        CmdRequestAddSymbolToAnalyzeEx("", "", oAnalyze.Symbol, oAnalyze.Country, oAnalyze.Exchange, oAnalyze.SymbolType, nPeriodicity, nCompression, enuSymbolCommand.enuSymbolAnalyze, DetermineAnalysisPriority(oAnalyze), enuProcessRequire.None, enuNeuralNetworkPass.enuAnalyze)
    End Sub

    ''' <summary>Charted symbols are analysed first.</summary>
    Public Function DetermineAnalysisPriority(ByVal oAnalyze As IAnalyze) As enuSymbolTestPriority Implements IOTProcessCallback.DetermineAnalysisPriority
        ' Matches on symbol only, without case, across all open chart windows; for example, an
        ' open "msft" chart gives "MSFT" chart priority whatever its exchange.
        If Not moMain Is Nothing AndAlso moMain.Windows.Values.Any(Function(w) String.Compare(w.Symbol.sSymbol, oAnalyze.Symbol, True) = 0) Then Return enuSymbolTestPriority.enuPriorityChart
        Return enuSymbolTestPriority.enuPriorityBulk
    End Function

    ''' <summary>
    ''' Maps the test priority onto the data server's "Chart" priority: chart priority becomes
    ''' highest, any other value becomes none. goDataServer must already exist.
    ''' </summary>
    Public Sub ChangeSymbolPriority(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nTestPriority As enuSymbolTestPriority) Implements IOTProcessCallback.ChangeSymbolPriority
        modMain.goDataServer.SetSymbolPriority(sSymbol, sCountry, sExchange, nSymbolType, "Chart", If(nTestPriority = enuSymbolTestPriority.enuPriorityChart, enuEventPriority.enuPriorityHighest, enuEventPriority.enuPriorityNone))
    End Sub

    ''' <summary>
    ''' The data server's requests for a symbol's data object: they run on the main window's
    ''' command timer, outside the data event that made them.
    ''' </summary>
    Public Sub CmdRequestAddDataItem(ByVal nCommand As enuCommandId, ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nNumRecs As Integer, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal bDeleteData As Boolean, ByVal bDownloadData As Boolean) Implements IOTProcessCallback.CmdRequestAddDataItem
        ' The same lock guards every access to the queue (here, ProcessDataItems,
        ' DataLoadIsPending, ClearDataQueue), so enqueue, dequeue, count and clear never
        ' interleave.
        SyncLock mcolDataItems
            ' The cast throws InvalidCastException unless oRTData is a CRTData.
            mcolDataItems.Enqueue(New CDataItem With {.nCommand = nCommand, .oData = CType(oRTData, CRTData), .nPeriodicity = nPeriodicity, .nCompression = nCompression,
                                                      .dStartDate = dStartDate, .dEndDate = dEndDate, .nNumRecs = nNumRecs, .bDeleteData = bDeleteData, .bDownloadData = bDownloadData})
        End SyncLock
        ' Turning on the command timer makes the main window drain the queue later; with no main
        ' window, items wait until ProcessDataItems is called.
        If Not moMain Is Nothing Then moMain.UI.tmrProcessCmdsEnabled = True
    End Sub

    ''' <summary>The queued data requests are made (the command timer).</summary>
    Friend Sub ProcessDataItems()
        ' Takes one item per lock and runs it outside the lock, so other threads can enqueue
        ' meanwhile; items added during the drain run in the same call.
        Do
            Dim oItem As CDataItem
            SyncLock mcolDataItems
                ' Leaving the loop from inside SyncLock still releases the lock.
                If mcolDataItems.Count = 0 Then Exit Do
                oItem = mcolDataItems.Dequeue()
            End SyncLock
            ' If RunDataItem lets an exception escape, this call ends and the remaining items stay
            ' queued for the next drain.
            RunDataItem(oItem)
        Loop
    End Sub

    ''' <summary>
    ''' Runs one request against the data server or the data object; the caller tag
    ''' "CmdRequestAddDataItem" goes to OpenHandle and CloseHandle.
    ''' </summary>
    Private Sub RunDataItem(ByVal oItem As CDataItem)
        Dim sNative As String = String.Empty
        Try
            Dim oDataServer As CDataServer = modMain.goDataServer
            With oItem
                Select Case .nCommand
                    Case enuCommandId.enuOpenHandle
                        oDataServer.OpenHandle(.oData, .oData.Symbol, .oData.Country, .oData.Exchange, .oData.SymbolType, "CmdRequestAddDataItem")
                    Case enuCommandId.enuCloseHandle
                        oDataServer.CloseHandle(.oData, False, "CmdRequestAddDataItem")
                    Case enuCommandId.enuRequestData
                        oDataServer.RequestData(.oData, .dStartDate, .dEndDate, .nNumRecs, .nPeriodicity, .nCompression)
                    Case enuCommandId.enuSymbolReloadData
                        ' The delete and download flags are the ones recorded at queue time.
                        .oData.ReloadData(.bDeleteData, .bDownloadData)
                    Case enuCommandId.enuDownloadDataForSymbol
                        ' The batch download runs only when that object exists; the reload that
                        ' follows happens either way, with both flags False.
                        If Not goOmniDataBatchDownload Is Nothing Then goOmniDataBatchDownload.DownloadSymbol(.oData.Symbol, .oData.Country, .oData.Exchange, .oData.SymbolType)
                        .oData.ReloadData(False, False)
                    Case Else
                        ' Commands without a branch are logged and dropped, not re-queued.
                        Log("Data request not run here: {0}", .nCommand.ToString())
                End Select
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ' The native details are appended below the managed stack trace in one log entry.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    Public Function DataLoadIsPending() As Boolean Implements IOTProcessCallback.DataLoadIsPending
        SyncLock mcolDataItems
            ' An item that is already running has been dequeued, so it does not count as pending.
            Return mcolDataItems.Count > 0
        End SyncLock
    End Function

    Public Sub ClearDataQueue() Implements IOTProcessCallback.ClearDataQueue
        SyncLock mcolDataItems
            ' Drops waiting requests only; an item already taken by ProcessDataItems still runs.
            mcolDataItems.Clear()
        End SyncLock
    End Sub

    Public Function ProcessSymbolCmdCount() As Integer Implements IOTProcessCallback.ProcessSymbolCmdCount
        ' Reports 0 when there is no main window.
        Return If(moMain Is Nothing, 0, moMain.QueuedSymbols)
    End Function

    ''' <summary>The queues run now (outside the timers), the commands, the symbols or both.</summary>
    Public Sub ProcessCommands(ByVal bProcessCommands As Boolean, ByVal bProcessSymbols As Boolean) Implements IOTProcessCallback.ProcessCommands
        If moMain Is Nothing Then Exit Sub
        ' Runs the command timer's handler once, which drains the queued commands.
        If bProcessCommands Then CType(moMain, IVTMDIMain).tmrProcessCmdsTimer()
        If bProcessSymbols Then
            ' Repeats the symbol timer's handler until the queue is empty, so it relies on each
            ' call taking at least one symbol off.
            Do While moMain.QueuedSymbols > 0
                CType(moMain, IVTMDIMain).tmrProcessSymbolTimer()
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Strategies and signals of the focus list's symbols for the dates given: every symbol is
    ''' queued for its analysis (its strategies, with the back-test when asked).
    ''' </summary>
    Public Sub RunTestsAndSignals(ByVal bDoTests As Boolean, ByVal bDoSignals As Boolean, ByVal dDateMarket As Date, ByVal dDateSignals As Date, ByVal nSubSet As Short, ByVal bLabMode As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bGroupComponents As Boolean, ByVal bRunPortfolioSimulation As Boolean, ByVal bCacheData As Boolean) Implements IOTProcessCallback.RunTestsAndSignals
        ' Every queued symbol gets analysis and strategies; for example, bDoTests and bCacheData
        ' both True add ForceBT and CacheData to those two flags.
        Dim nCommand As enuSymbolCommand = enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies
        If bDoTests Then nCommand = nCommand Or enuSymbolCommand.enuSymbolAnalyzeForceBT
        If bCacheData Then nCommand = nCommand Or enuSymbolCommand.enuSymbolCacheData
        Dim atSymbols() As tSymbol = Nothing
        For nIndex As Integer = 0 To goWorld.GetAllSymbols(atSymbols) - 1
            ' Group symbols are queued only when bGroupComponents is set; all others always are.
            If bGroupComponents OrElse atSymbols(nIndex).nSymbolType <> enuSymbolType.enuSymbolTypeGroup Then
                ' moMain is used unchecked here, so a main window must exist.
                moMain.QueueSymbol(atSymbols(nIndex), goGlobals.MainPeriodicity, goGlobals.MainCompression, nCommand, nTrainingPass)
            End If
        Next
    End Sub

    ''' <summary>The strategies' focus list tables are made anew from the analysis (the symbols are analysed again).</summary>
    Public Sub UpdateAllStrategyTables() Implements IOTProcessCallback.UpdateAllStrategyTables
        ' A signals-only pass at the current time, with no back-test, groups or caching.
        RunTestsAndSignals(False, True, Now, Now, 0, False, enuNeuralNetworkPass.enuAnalyze, False, False, False)
    End Sub

    Public Function NeedToRunSignalOnSymbol(ByVal oSymbol As INSSymbol, ByVal nSubSet As enumRunType, ByVal dtSettings As Date) As Boolean Implements IOTProcessCallback.NeedToRunSignalOnSymbol
        ' Focus-list membership alone decides; the run type and the settings date do not change
        ' the answer.
        Return oSymbol.InFocusList
    End Function

    ''' <summary>Deletes the data of the focus list's symbols (all of it, or the bars after the date / beyond the number).</summary>
    Public Sub DoBatchDelete(ByVal nCurrentGrid As enuFLGrid, ByVal nOptionDeleteData As enuDeleteData, ByVal nNumBars As Integer, ByVal dDate As Date) Implements IOTProcessCallback.DoBatchDelete
        Dim atSymbols() As tSymbol = Nothing
        For nIndex As Integer = 0 To goWorld.GetAllSymbols(atSymbols) - 1
            With atSymbols(nIndex)
                ' Each symbol's data of the main timeframe in the current profile mode is deleted
                ' through the data server.
                modMain.goDataServer.DeleteData(.sSymbol, .sCountry, .sExchange, .nSymbolType, goWorld.ProfileMode, goGlobals.MainPeriodicity, goGlobals.MainCompression, True)
            End With
        Next
    End Sub
#End Region

#Region "The main window and its charts"
    Public Property mdiWindowState() As Short Implements IOTProcessCallback.mdiWindowState
        Get
            ' Both accessors use moMain unchecked; the setter relies on Option Strict Off to turn
            ' the Short back into a FormWindowState.
            Return CShort(moMain.UI.WindowState)
        End Get
        Set(ByVal nState As Short)
            moMain.UI.WindowState = nState
        End Set
    End Property

    Public Sub PreventShadows(ByVal bReRender As Boolean) Implements IOTProcessCallback.PreventShadows
        ' Does nothing without a main window.
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).PreventShadows(bReRender)
    End Sub

    Private Function WindowOfChart(ByVal oChart As IGalmeLia) As CChartWindow
        If moMain Is Nothing Then Return Nothing
        ' Matches by object identity, so charts not held in moMain.Windows are ignored by every
        ' chart method below; returns Nothing when there is no main window.
        Return moMain.Windows.Values.FirstOrDefault(Function(w) w.Chart Is oChart)
    End Function

    Public Sub SetActiveChart(ByVal oChart As IGalmeLia) Implements IOTProcessCallback.SetActiveChart
        Dim oWindow As CChartWindow = WindowOfChart(oChart)
        If oWindow Is Nothing Then Exit Sub
        ' Activation here only puts the chart's symbol in the main window's symbol box.
        moMain.UI.txtSymbolText = oWindow.Symbol.sSymbol
    End Sub

    Public Sub ChartControlMaximize(ByVal oChartMaximized As IGalmeLia) Implements IOTProcessCallback.ChartControlMaximize
        Dim oWindow As CChartWindow = WindowOfChart(oChartMaximized)
        ' Acts on the form holding the chart; an unknown chart is ignored.
        If Not oWindow Is Nothing Then oWindow.Window.WindowState = FormWindowState.Maximized
    End Sub

    Public Sub ChartControlRestore(ByVal oChart As IGalmeLia) Implements IOTProcessCallback.ChartControlRestore
        Dim oWindow As CChartWindow = WindowOfChart(oChart)
        If Not oWindow Is Nothing Then oWindow.Window.WindowState = FormWindowState.Normal
    End Sub

    Public Sub ChartControlMinimize(ByVal oChart As IGalmeLia) Implements IOTProcessCallback.ChartControlMinimize
        Dim oWindow As CChartWindow = WindowOfChart(oChart)
        If Not oWindow Is Nothing Then oWindow.Window.WindowState = FormWindowState.Minimized
    End Sub

    Public Sub ChartControlClose(ByVal oChart As IGalmeLia) Implements IOTProcessCallback.ChartControlClose
        Dim oWindow As CChartWindow = WindowOfChart(oChart)
        ' Closed through moMain.CloseChart rather than the form directly.
        If Not oWindow Is Nothing Then moMain.CloseChart(oWindow)
    End Sub

    ''' <summary>The chart switches between its symbol and the symbol's group.</summary>
    Public Sub ToggleGroup(ByVal oChart As IGalmeLia) Implements IOTProcessCallback.ToggleGroup
        Dim oWindow As CChartWindow = WindowOfChart(oChart)
        ' A chart whose symbol has no group is left unchanged.
        If oWindow Is Nothing OrElse Len(oWindow.Symbol.sGroup) = 0 Then Exit Sub
        Dim tGroup As New tSymbol
        ' The group is shown by name only: its symbol, display symbol and name are all the group
        ' name, with country and exchange left empty.
        tGroup.sSymbol = oWindow.Symbol.sGroup : tGroup.sDisplaySymbol = tGroup.sSymbol : tGroup.sName = tGroup.sSymbol : tGroup.nSymbolType = enuSymbolType.enuSymbolTypeGroup
        ' It replaces the symbol in the same window and keeps that window's timeframe.
        moMain.ShowSymbol(oWindow, tGroup, oWindow.Periodicity, oWindow.Compression)
    End Sub

    Public Sub CloseAllCharts() Implements IOTProcessCallback.CloseAllCharts
        If Not moMain Is Nothing Then moMain.CloseAllCharts()
    End Sub

    Public Sub CloseFloatingCharts() Implements IOTProcessCallback.CloseFloatingCharts
        If Not moMain Is Nothing Then moMain.UI.CloseAllFloatingCharts()
    End Sub

    ''' <summary>The chart of the symbol (the active one shows it).</summary>
    Public Function QuickChartChartSymbol(ByVal sSymbol As String) As Boolean Implements IOTProcessCallback.QuickChartChartSymbol
        If moMain Is Nothing Then Return False
        Dim tSymbol As tSymbol
        ' The resolved record is not used further; ReplaceChart gets the string as typed, and only
        ' after resolution succeeds.
        If Not moMain.ResolveSymbol(sSymbol, tSymbol) Then Return False
        CType(moMain, IVTMDIMain).ReplaceChart(sSymbol, False, False)
        Return True
    End Function

    ''' <summary>The charts are drawn again for the bars the data server now holds.</summary>
    Public Sub ChartBookReload(ByVal bAllCharts As Boolean, ByVal sSpecificSymbol As String) Implements IOTProcessCallback.ChartBookReload
        If moMain Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moMain.Windows.Values
            ' Symbols are compared without case; with bAllCharts every window is rebound whatever
            ' sSpecificSymbol is.
            If bAllCharts OrElse String.Compare(oWindow.Symbol.sSymbol, sSpecificSymbol, True) = 0 Then oWindow.Rebind()
        Next
    End Sub

    Public Sub LoadChartBooks() Implements IOTProcessCallback.LoadChartBooks
        ChartBookReload(True, String.Empty)
    End Sub

    Public Sub SetDataValuesWindow(ByVal oChart As IGalmeLia, ByVal dDate As Date) Implements IOTProcessCallback.SetDataValuesWindow
        ' Only stores the date; UpdateChartDate applies it to the charts.
        mdChartDate = dDate
    End Sub

    ''' <summary>The crosshairs are shown on every chart, or on none.</summary>
    Public Sub SetCrosshairVisible(ByVal oChart As IGalmeLia, ByVal bVisible As Boolean) Implements IOTProcessCallback.SetCrosshairVisible
        If moMain Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moMain.Windows.Values
            ' Every chart except the one that raised the change is redrawn.
            If Not oWindow.Chart Is oChart Then oWindow.Render()
        Next
    End Sub

    Public Sub SetChartForDragDropStart(ByVal oChart As IGalmeLia) Implements IOTProcessCallback.SetChartForDragDropStart
        ' Drag start is treated as activating the chart.
        SetActiveChart(oChart)
    End Sub

    ''' <summary>The charts take the chart options anew.</summary>
    Public Sub SetupChartControls() Implements IOTProcessCallback.SetupChartControls
        If moMain Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moMain.Windows.Values
            ' Every open chart reapplies its template with all update kinds.
            oWindow.Chart.ApplyTemplate(True, True, CyraLia.CChartTemplate.enuTemplateUpdate.enuAll)
        Next
    End Sub

    Public Sub UpdateChartDate() Implements IOTProcessCallback.UpdateChartDate
        If moMain Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moMain.Windows.Values
            ' The stored date is pushed only once set past Date.MinValue; each chart is redrawn
            ' either way.
            If mdChartDate > Date.MinValue Then CType(oWindow.Chart, IGalmeLia).RightDate = mdChartDate
            oWindow.Render()
        Next
    End Sub

    Public Property ChartDays() As Integer Implements IOTProcessCallback.ChartDays
        Get
            Return mnChartDays
        End Get
        Set(ByVal nDays As Integer)
            ' Stored as given, with no range check.
            mnChartDays = nDays
        End Set
    End Property

    Public Property ChartDate() As Date Implements IOTProcessCallback.ChartDate
        Get
            Return mdChartDate
        End Get
        Set(ByVal dDate As Date)
            mdChartDate = dDate
        End Set
    End Property

    Public Sub UpdateBarsLoaded(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTProcessCallback.UpdateBarsLoaded
        If moMain Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moMain.Windows.Values
            ' Only windows of exactly this periodicity and compression are rebound.
            If oWindow.Periodicity = nPeriodicity AndAlso oWindow.Compression = nCompression Then oWindow.Rebind()
        Next
    End Sub

    Public Sub GetMinPeridicity(ByRef nMinPeriodicity As enuPeriodicity, ByRef nMinCompression As Short) Implements IOTProcessCallback.GetMinPeridicity
        ' Both values are filled ByRef from the profile.
        goProfile.DetermineMinimumPC(nMinPeriodicity, nMinCompression)
    End Sub

    ''' <summary>The back-test's last bar: the forward-test's bars (of the update timeframe) before the market date.</summary>
    Public Function CalculateBTEndDate(ByVal oTP As INSTradePeriodPC, ByVal dMarketDate As Date, ByVal nUpdatePeriodicity As enuPeriodicity, ByVal nUpdateCompression As Short, ByVal nLenFT As Integer) As Date Implements IOTProcessCallback.CalculateBTEndDate
        ' The market date is snapped to its trade-date bar of the update timeframe on the symbol's
        ' exchange.
        Dim dEnd As Date = goTradePeriodMgr.MakeTradeDate(oTP.Country, oTP.Exchange, dMarketDate, nUpdatePeriodicity, nUpdateCompression)
        ' A forward test of zero or fewer bars leaves the back-test ending on the market bar
        ' itself.
        If nLenFT <= 0 Then Return dEnd
        ' Example: nLenFT 5 steps five update-timeframe bars back from that bar.
        Return goTradePeriodMgr.DateBarsAfter(oTP.Country, oTP.Exchange, dEnd, -nLenFT, nUpdatePeriodicity, nUpdateCompression)
    End Function

    ''' <summary>The patterns' strength the alerts require (Options: PatternPower).</summary>
    Public Function GetPatternPower() As enuPatternPower Implements IOTProcessCallback.GetPatternPower
        ' The INI integer is converted unchecked, so a stored value outside the enum passes
        ' through unchanged; unset gives enuPatternPower3.
        Return CType(goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "PatternPower", CInt(enuPatternPower.enuPatternPower3)), enuPatternPower)
    End Function
#End Region

#Region "The focus list"
    Public Property FLVisible() As Boolean Implements IOTProcessCallback.FLVisible
        Get
            Return mbFLVisible
        End Get
        Set(ByVal bVisible As Boolean)
            mbFLVisible = bVisible
            ' The menu check follows the value only when a main window exists; the value is stored
            ' regardless.
            If Not moMain Is Nothing Then moMain.UI.mnuViewListChecked = bVisible
        End Set
    End Property

    Public Sub FLRefresh() Implements IOTProcessCallback.FLRefresh
        ' A full refresh (True), where frmFocusListDataChanged passes False.
        goWorld.UpdateWorld(True)
    End Sub

    Public Sub FLSetFocus() Implements IOTProcessCallback.FLSetFocus
        ' Focus means showing the main window, which hosts the list.
        If Not moMain Is Nothing Then moMain.UI.Show()
    End Sub

    Public Sub frmFocusListDataChanged() Implements IOTProcessCallback.frmFocusListDataChanged
        goWorld.UpdateWorld(False)
    End Sub

    Public Sub frmFocusListDateOfSignals(ByVal dDate As Date) Implements IOTProcessCallback.frmFocusListDateOfSignals
        ' Shares mdChartDate with SetDataValuesWindow and the ChartDate property.
        mdChartDate = dDate
    End Sub

    ''' <summary>The charts of a symbol the focus list let go of are closed.</summary>
    Public Sub frmFocusListFreeObjectReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchangeName As String, ByVal nSymbolType As enuSymbolType) Implements IOTProcessCallback.frmFocusListFreeObjectReference
        If moMain Is Nothing Then Exit Sub
        ' Iterates over a snapshot, because enumerating Windows while CloseChart changes it would
        ' throw InvalidOperationException.
        For Each oWindow As CChartWindow In moMain.Windows.Values.ToList()
            ' Matches by symbol only, without case, so charts of the same symbol on another
            ' exchange close too.
            If String.Compare(oWindow.Symbol.sSymbol, sSymbol, True) = 0 Then moMain.CloseChart(oWindow)
        Next
    End Sub

    ''' <summary>The symbol's row changed: it shows its values anew, its charts are drawn again.</summary>
    Public Sub frmFocusListRefreshRow(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType) Implements IOTProcessCallback.frmFocusListRefreshRow
        ' The row is refreshed first, then every chart of that symbol is rebound.
        If Not moMain Is Nothing Then moMain.FocusList.DataChanged(sSymbol)
        ChartBookReload(False, sSymbol)
    End Sub

    Public Sub frmFocusListApplyChartOptions() Implements IOTProcessCallback.frmFocusListApplyChartOptions
        SetupChartControls()
    End Sub

    ''' <summary>True when the focus list holds the symbol (added first when asked to).</summary>
    Public Function frmFocusListSymbolExists(ByVal sSymbol As String, ByVal bAdd As Boolean, ByVal sListID As String) As Boolean Implements IOTProcessCallback.frmFocusListSymbolExists
        Dim sBase As String = String.Empty, sName As String = String.Empty, sCountry As String = String.Empty
        Dim sExchange As String = String.Empty, sGroup As String = String.Empty, nType As enuSymbolType
        ' A symbol already in the profile returns True without being added again.
        If goWorld.FindSymbolEx(sSymbol, sBase, sName, sCountry, sExchange, sGroup, nType) Then Return True
        If Not bAdd Then Return False
        ' Added as a stock using whatever country and exchange the failed lookup left (empty at
        ' the start), which ResolveSymbolEx replaces with defaults when empty.
        Return AddNewSymbol(enuSymbolType.enuSymbolTypeStock, sSymbol, sCountry, sExchange)
    End Function

    Public Sub frmFocusListUpdateSymbolFilter(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType) Implements IOTProcessCallback.frmFocusListUpdateSymbolFilter
        ChartBookReload(False, sSymbol)
    End Sub

    Public Sub frmFocusListUpdateTimeframeSignals() Implements IOTProcessCallback.frmFocusListUpdateTimeframeSignals
        goWorld.UpdatePlots()
    End Sub

    ''' <summary>The focus list's keys: Delete removes the active chart's symbol from the profile.</summary>
    Public Sub frmFocusListCheckKeyDown(ByVal nKeyCode As Integer, ByVal nShift As Integer) Implements IOTProcessCallback.frmFocusListCheckKeyDown
        ' Only the Delete key acts; the shift state does not matter.
        If nKeyCode = Keys.Delete AndAlso Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuRemoveGroupOrSymbolClick()
    End Sub

    Public Sub frmFocusListRefreshData() Implements IOTProcessCallback.frmFocusListRefreshData
        ChartBookReload(True, String.Empty)
    End Sub

    Public Sub frmFocusListSetFontSize(ByVal fFontSize As Single, ByVal bAdvanceFLEnabled As Boolean) Implements IOTProcessCallback.frmFocusListSetFontSize
        ' CInt rounds half to even, so 8.5 becomes 8 and 9.5 becomes 10.
        goGlobals.GridFontSize = CInt(fFontSize)
    End Sub
#End Region

#Region "Program"
    ''' <summary>The real-time feed starts with the program (always, or for a real-time profile).</summary>
    Public Sub StartupRealtime(ByVal nStartupType As enuRTStartup) Implements IOTProcessCallback.StartupRealtime
        ' Manual startup never starts the feed here.
        If nStartupType = enuRTStartup.enuManual Then Exit Sub
        ' A real-time-profile startup starts the feed only for a real-time profile; any other
        ' startup value starts it.
        If nStartupType = enuRTStartup.enuRTProfile AndAlso Not goWorld.IsRTProfile Then Exit Sub
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuToolsInitializeDatafeedClick()
    End Sub

    Public Sub ManageTemplates() Implements IOTProcessCallback.ManageTemplates
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuEditChartOptionsClick()
    End Sub

    Public Sub ViewDataPeriod() Implements IOTProcessCallback.ViewDataPeriod
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuEditVotePCsClick()
    End Sub

    Public Sub EditTradeplans() Implements IOTProcessCallback.EditTradeplans
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuEditTradePlansClick()
    End Sub

    Public Sub EditPatterns() Implements IOTProcessCallback.EditPatterns
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuEditPatternsClick()
    End Sub

    Public Sub EditPrintSetup() Implements IOTProcessCallback.EditPrintSetup
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuPrintReportsClick()
    End Sub

    Public Sub ImportPriorSettings(ByVal bOnStartup As Boolean) Implements IOTProcessCallback.ImportPriorSettings
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuToolsImportPriorSettingsClick()
    End Sub

    ''' <summary>The profile's database is repaired (compacted) and opened again.</summary>
    Public Sub ShowRepairForm() Implements IOTProcessCallback.ShowRepairForm
        ' Anything but Yes leaves the profile untouched.
        If MsgBox(TL("Repair the profile %1?", goProfile.Name), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        ' VACUUM runs on the open profile database, which UpdateProfile then reopens, closing its
        ' charts and clearing the symbol queue.
        goGlobals.gdbProfile.Execute("VACUUM")
        UpdateProfile(goProfile.ProfileDatabase)
    End Sub

    Public Sub ShowRegistration() Implements IOTProcessCallback.ShowRegistration
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuHelpRegistrationClick()
    End Sub

    Public Sub ShowDeleteProfile() Implements IOTProcessCallback.ShowDeleteProfile
        If Not moMain Is Nothing Then CType(moMain, IVTMDIMain).mnuFileDeleteClick(String.Empty)
    End Sub

    ''' <summary>The product's edition the licence grants (its name, with the add-ons unless only the product is asked).</summary>
    Public Function Edition(ByVal bMainProductOnly As Boolean) As String Implements IOTProcessCallback.Edition
        ' "Professional" requires the PRO authorisation; otherwise "Standard".
        Dim sEdition As String = If(moSecurity.AuthorizedPRO, "Professional", "Standard")
        If bMainProductOnly Then Return sEdition
        ' The add-on is appended after a space, for example giving "Professional DalveDex"; it is
        ' skipped when only the main product is asked.
        If moSecurity.AuthorizedDalveDex Then sEdition &= " DalveDex"
        Return sEdition
    End Function

    ''' <summary>The services the user is entitled to (the licence's products).</summary>
    Public Function FormatSubscriptionsInfo() As String Implements IOTProcessCallback.FormatSubscriptionsInfo
        Dim colProducts As New List(Of String)
        If moSecurity.AuthorizedPRO Then colProducts.Add("PRO")
        If moSecurity.AuthorizedDalveDex Then colProducts.Add("DalveDex")
        If goGlobals.EntitledForOptions Then colProducts.Add("Options")
        If goGlobals.TradeViewFeature Then colProducts.Add("TradeView")
        ' Entitlements are joined with ", " in a fixed order; with none, the translated "No
        ' subscriptions" is returned.
        Return If(colProducts.Count = 0, TL("No subscriptions"), String.Join(", ", colProducts))
    End Function

    ''' <summary>The error log is posted to the log server of the product INI ([WEB] LogServer).</summary>
    Public Sub SubmitLogs() Implements IOTProcessCallback.SubmitLogs
        ' The server comes from the product INI under AppPath, not from the user's settings.
        Dim sServer As String = CIni.LoadStringFromIni(AppPath & "Database\VTWeb.INI", "WEB", "LogServer", "")
        Dim sLog As String = AppPath & LOG_FILE
        ' Nothing is posted when no server is set or the log file is missing.
        If Len(sServer) = 0 OrElse Not File.Exists(sLog) Then Exit Sub
        Dim oInet As New CInet(30, False)
        Dim colParams As New Specialized.NameValueCollection
        ' The whole log is read into memory and sent as one form field, "LogFile".
        colParams.Add("LogFile", File.ReadAllText(sLog))
        oInet.PostData(sServer, colParams)
    End Sub

    ''' <summary>Another profile opens: the charts close, the symbols queued for the last one are dropped, the world and the data server take the profile.</summary>
    Public Sub UpdateProfile(ByVal sProfilePath As String) Implements IOTProcessCallback.UpdateProfile
        ' The colons keep all three calls inside the single-line If, so they run only with a main
        ' window and before the new profile opens.
        If Not moMain Is Nothing Then moMain.CloseAllCharts() : moMain.ReleaseAnalyses() : moMain.ClearSymbolQueue()
        ' The profile opens first because the timeframes and alerts are loaded from it; these
        ' steps run even without a main window.
        OpenProfile(sProfilePath)
        LoadTimeframes()
        LoadAlerts()
        ' The caption, the recent-file list and the profile's charts need the main window.
        If moMain Is Nothing Then Exit Sub
        moMain.UI.SetProfileCaption(goProfile.Name, goProfile.ProfileDatabase, True)
        moMain.UI.UpdateRecentFileList(goProfile.ProfileDatabase)
        moMain.OpenProfileCharts()
    End Sub

    ''' <summary>Where another product of the maker is installed (its settings' InstallPath).</summary>
    Public Function GetProductInstallPath(ByVal sProduct As String) As String Implements IOTProcessCallback.GetProductInstallPath
        Return InstallPath(sProduct)
    End Function

    ''' <summary>The web service's OmniData settings are fetched again into Database\VTWeb.INI ([OmniData]).</summary>
    Public Sub DownloadWEBIniFile(ByVal bRetry As Boolean) Implements IOTProcessCallback.DownloadWEBIniFile
        Dim oWeb As New VTWeb110.CWebComm
        Dim colSettings As Specialized.StringDictionary = oWeb.GetOmniDataSettings()
        ' One retry at most, and only when asked.
        If colSettings Is Nothing AndAlso bRetry Then colSettings = oWeb.GetOmniDataSettings()
        If colSettings Is Nothing Then Exit Sub
        ' Each returned key is written into that INI section; keys missing from the reply keep
        ' their old values.
        For Each sKey As String In colSettings.Keys
            CIni.SaveStringToIni(AppPath & "Database\VTWeb.INI", "OmniData", sKey, colSettings(sKey))
        Next
    End Sub

    Public Sub ShowSplash(ByVal bShow As Boolean) Implements IOTProcessCallback.ShowSplash
        moCoreLib.ShowSplash(bShow)
    End Sub

    ''' <summary>The OmniVest accounts join the brokerage (an OmniVest publisher only).</summary>
    Public Sub InitializeOmniVest() Implements IOTProcessCallback.InitializeOmniVest
        If Not goBrokerManager Is Nothing Then goBrokerManager.RefreshEliteTraderAccounts()
    End Sub

    Public Sub TerminateOmniVest() Implements IOTProcessCallback.TerminateOmniVest
        If Not goBrokerManager Is Nothing Then goBrokerManager.RefreshEliteTraderAccounts()
    End Sub

    ''' <summary>The server scans' lists are loaded (the scans' manager).</summary>
    Public Sub InitializeServerScans() Implements IOTProcessCallback.InitializeServerScans
        ' The cast throws InvalidCastException unless goMarketScans is a CMarketScansManager.
        If Not goMarketScans Is Nothing Then CType(goMarketScans, QuariVex.CMarketScansManager).Initialize()
    End Sub

    Public Sub UpdateTradeViewUI() Implements IOTProcessCallback.UpdateTradeViewUI
        If Not moMain Is Nothing Then moMain.UI.UpdateTradeViewUI()
    End Sub

    ''' <summary>The PrivoTra methods the loader listed, kept for the main window (the loader lists them before it exists).</summary>
    Private masPrivoTraMethods() As String

    Public Sub UpdatePrivoTraUI(ByRef asPrivoTraMethods() As String) Implements IOTProcessCallback.UpdatePrivoTraUI
        ' The list is kept even without a main window, so it is available once the window exists.
        masPrivoTraMethods = asPrivoTraMethods
        ' Both UI calls are inside the single-line If, so the profile's selection runs only after
        ' the window has the list.
        If Not moMain Is Nothing Then moMain.UI.UpdatePrivoTraUI(asPrivoTraMethods) : moMain.UI.SelectPrivoTraForProfile()
    End Sub

    ''' <summary>The signal watch's automatic mode ended (its timer's window closed).</summary>
    Public Sub AutoModeTimerFormClosed() Implements IOTProcessCallback.AutoModeTimerFormClosed
        ' Ends the mode and drops the remaining profiles, so later ticks return at once.
        mbAutoMode = False
        mcolAutoModeProfiles.Clear()
    End Sub

    ''' <summary>The automatic mode's next profile: it opens and its symbols are updated and analysed.</summary>
    Public Sub AutoModeTimerTick() Implements IOTProcessCallback.AutoModeTimerTick
        ' With the mode off or no profiles left, the flag is cleared and the tick does nothing.
        If Not mbAutoMode OrElse mcolAutoModeProfiles.Count = 0 Then mbAutoMode = False : Exit Sub
        ' While symbols from the previous profile are still queued, the tick returns and the next
        ' one tries again.
        If Not moMain Is Nothing AndAlso moMain.QueuedSymbols > 0 Then Exit Sub
        ' The next profile opens through UpdateProfile, then all its symbols are queued for a
        ' signals pass.
        UpdateProfile(mcolAutoModeProfiles.Dequeue())
        RunTestsAndSignals(False, True, Now, Now, 0, False, enuNeuralNetworkPass.enuAnalyze, False, False, False)
    End Sub

    ''' <summary>The profiles the signal watch's automatic mode runs through.</summary>
    Friend Sub StartAutoMode(ByVal asProfiles() As String)
        ' Starting again discards any profiles left from an earlier run.
        mcolAutoModeProfiles.Clear()
        For Each sProfile As String In asProfiles
            ' A name without a backslash becomes AppPath & "PROFILES\name.vtp"; for example,
            ' "Growth" gives PROFILES\Growth.vtp, while anything containing "\" is taken as a
            ' path.
            mcolAutoModeProfiles.Enqueue(If(sProfile.Contains("\"), sProfile, AppPath & "PROFILES\" & sProfile & ".vtp"))
        Next
        ' An empty list leaves the mode off.
        mbAutoMode = mcolAutoModeProfiles.Count > 0
    End Sub
#End Region

End Class
