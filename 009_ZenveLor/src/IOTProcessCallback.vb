''' <summary>
''' Several members return results only through ByRef arguments. Pass variables, not expressions, or
''' the returned values are lost in a temporary copy.
''' </summary>
Public Interface IOTProcessCallback

    ''' <summary>
    ''' Parameterless sub with no return value. A class that Implements IOTProcessCallback must
    ''' supply this member and every other member here, or it will not compile.
    ''' </summary>
    Sub AutoModeTimerFormClosed()
    Sub AutoModeTimerTick()
    ''' <summary>
    ''' The property is declared with neither ReadOnly nor WriteOnly, so implementers must provide
    ''' both Get and Set. The value is a 16-bit Short, limited to -32768 through 32767.
    ''' </summary>
    Property mdiWindowState() As Short

    ''' <summary>
    ''' tSettings and stats are ByRef, so the implementation can write results back into the
    ''' caller's variables.
    ''' </summary>
    Sub CalculateGroupStatisticsPC(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nSymbolClass As enuSymbolClass, ByVal sCorrSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sStrategy As String, ByVal bUpdateFL As Boolean, ByRef tSettings As TypeGroupTraderSettings, ByRef stats As TSTATS)
    ''' <summary>
    ''' nSymbolClass and sCorrSymbol are ByRef and carry extra results next to the Boolean return.
    ''' </summary>
    Function IsGroupSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef nSymbolClass As enuSymbolClass, ByRef sCorrSymbol As String) As Boolean
    ''' <summary>
    ''' This member and the frmFocusList members are declared Overloads. Any added member of the
    ''' same name must also be declared Overloads or it will not compile.
    ''' </summary>
    Overloads Function ResolveSymbolEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByRef tSymbol As tSymbol) As Boolean
    ''' <summary>
    ''' Both flags are passed ByVal, so the implementation cannot change the caller's variables.
    ''' Callers may set them independently, giving four combinations.
    ''' </summary>
    Sub ProcessCommands(ByVal bProcessCommands As Boolean, ByVal bProcessSymbols As Boolean)
    ''' <summary>
    ''' nPeriodicity and nCompression travel as a pair here and in several other members, including
    ''' CmdRequestAddSymbolToAnalyzeEx, CmdRequestAddDataItem, LoadOTData and UpdateBarsLoaded.
    ''' Every compression argument in this interface is a Short.
    ''' </summary>
    Sub QueueAnalysis(ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    ''' <summary>
    ''' vtData is typed Object, so any value or reference can be passed. Under Option Strict On, an
    ''' implementation must convert it to its actual type before using that type's members.
    ''' </summary>
    Sub CmdRequest(ByVal nCmd As enuCommandId, ByVal vtData As Object, ByVal nRequire As enuProcessRequire)
    ''' <summary>
    ''' Takes the same ten arguments as CmdRequestAddSymbolToAnalyzeEx, minus that member's
    ''' nPeriodicity and nCompression. All of them are ByVal.
    ''' </summary>
    Sub CmdRequestAddSymbolToAnalyze(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass)
    Sub CmdRequestAddSymbolToAnalyzeEx(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass)
    ''' <summary>
    ''' Takes a start DateTime, an end DateTime and, separately, an Integer record count. It also
    ''' takes two independent ByVal flags, bDeleteData and bDownloadData.
    ''' </summary>
    Sub CmdRequestAddDataItem(ByVal nCommand As enuCommandId, ByVal oRTData As ZenveLor.IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As System.DateTime, ByVal dEndDate As System.DateTime, ByVal nNumRecs As Integer, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal bDeleteData As Boolean, ByVal bDownloadData As Boolean)
    ''' <summary>
    ''' dtSettings is declared As Date, which in Visual Basic is the same type as the
    ''' System.DateTime used elsewhere in this interface.
    ''' </summary>
    Function NeedToRunSignalOnSymbol(ByVal oSymbol As ZenveLor.INSSymbol, ByVal nSubSet As ZenveLor.enumRunType, ByVal dtSettings As Date) As Boolean
    ''' <summary>
    ''' Takes periodicity and compression as two separate arguments, whereas LoadOTDataNET takes a
    ''' single ZenveLor.IPeriod in their place.
    ''' </summary>
    Function LoadOTData(ByVal oSymbol As ZenveLor.INSSymbol, ByVal dMarketDate As System.DateTime, ByVal nDataType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
    ''' <summary>
    ''' bAdjustNumRec and dStartDate are ByRef, so both may change on the caller's side. Unlike
    ''' LoadOTData, this returns an IOTDP rather than an Integer.
    ''' </summary>
    Function LoadOTDataNET(ByVal oSymbol As ZenveLor.INSSymbol, ByVal dMarketDate As System.DateTime, ByVal nDataType As enuSymbolType, ByVal oPeriod As ZenveLor.IPeriod, ByRef bAdjustNumRec As Boolean, ByRef dStartDate As System.DateTime) As IOTDP

    ''' <summary>
    ''' frmFocusListRefreshData and frmFocusListSetFontSize, further down, are declared without the
    ''' Overloads keyword that these frmFocusList members carry.
    ''' </summary>
    Overloads Sub frmFocusListDataChanged()
    Overloads Sub frmFocusListDateOfSignals(ByVal dDate As System.DateTime)
    Overloads Sub frmFocusListFreeObjectReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchangeName As String, ByVal nSymbolType As enuSymbolType)
    Overloads Sub frmFocusListRefreshRow(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType)
    Overloads Sub frmFocusListApplyChartOptions()
    ''' <summary>
    ''' This is the only frmFocusList member that returns a value. All three of its arguments are
    ''' ByVal, so the Boolean is its sole output.
    ''' </summary>
    Overloads Function frmFocusListSymbolExists(ByVal sSymbol As String, ByVal bAdd As Boolean, ByVal sListID As String) As Boolean
    Overloads Sub frmFocusListUpdateSymbolFilter(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType)
    Overloads Sub frmFocusListUpdateTimeframeSignals()
    ''' <summary>
    ''' Both the key code and the shift state are plain Integers rather than an enumeration, so any
    ''' Integer value type-checks.
    ''' </summary>
    Overloads Sub frmFocusListCheckKeyDown(ByVal nKeyCode As Integer, ByVal nShift As Integer)
    Sub LoadChartBooks()
    Sub StartupRealtime(ByVal nStartupType As enuRTStartup)
    Sub ManageTemplates()
    Sub ViewDataPeriod()
    Sub EditTradeplans()
    Sub ImportPriorSettings(ByVal bOnStartup As Boolean)
    Sub ShowRepairForm()
    Sub CloseAllCharts()
    Sub CloseFloatingCharts()
    Sub ShowRegistration()
    Function Edition(ByVal bMainProductOnly As Boolean) As String
    Sub SetupChartControls()
    Sub UpdateChartDate()
    ''' <summary>
    ''' ChartDays and ChartDate are read-write properties, so implementers need both Get and Set
    ''' accessors for each.
    ''' </summary>
    Property ChartDays() As Integer
    Property ChartDate() As System.DateTime
    Function FormatSubscriptionsInfo() As String
    Sub SubmitLogs()
    Sub ShowDeleteProfile()
    Property FLVisible() As Boolean
    Sub FLRefresh()
    Sub FLSetFocus()
    ''' <summary>
    ''' bAlertUI is ByVal, and the outcome comes back only as the Boolean return.
    ''' </summary>
    Function ValidProfileToImport(ByVal sPath As String, ByVal bAlertUI As Boolean) As Boolean
    Function ImportSymbols(ByVal sPath As String, ByVal nImportList As enuScanList, ByVal sListID As String) As Boolean
    Sub ChartBookReload(ByVal bAllCharts As Boolean, ByVal sSpecificSymbol As String)
    ''' <summary>
    ''' The symbol, country and exchange strings are ByRef, so the caller's values may be rewritten.
    ''' </summary>
    Function AddNewSymbol(ByVal nSymbolType As enuSymbolType, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String) As Boolean
    Sub EditPatterns()
    Sub EditPrintSetup()
    Function ProcessSymbolCmdCount() As Integer
    Function DetermineAnalysisPriority(ByVal oAnalyze As ZenveLor.IAnalyze) As enuSymbolTestPriority
    Sub DoBatchDelete(ByVal nCurrentGrid As ZenveLor.enuFLGrid, ByVal nOptionDeleteData As ZenveLor.enuDeleteData, ByVal nNumBars As Integer, ByVal dDate As System.DateTime)
    ''' <summary>
    ''' Takes ten ByVal arguments, including two DateTimes. nSubSet is a Short here, while
    ''' NeedToRunSignalOnSymbol takes its nSubSet as ZenveLor.enumRunType, so under Option Strict On
    ''' one cannot be passed as the other without conversion.
    ''' </summary>
    Sub RunTestsAndSignals(ByVal bDoTests As Boolean, ByVal bDoSignals As Boolean, ByVal dDateMarket As System.DateTime, ByVal dDateSignals As System.DateTime, ByVal nSubSet As Short, ByVal bLabMode As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bGroupComponents As Boolean, ByVal bRunPortfolioSimulation As Boolean, ByVal bCacheData As Boolean)
    Sub UpdateAllStrategyTables()
    Sub PreventShadows(ByVal bReRender As Boolean)
    ''' <summary>
    ''' Takes two ByVal strings and returns a ZenveLor.INSLoadSave interface reference, so callers
    ''' see only that interface, not a concrete class.
    ''' </summary>
    Function GetLoadSave(ByVal sDataSource As String, ByVal sDataPath As String) As ZenveLor.INSLoadSave
    ''' <summary>
    ''' All eight values come back through ByRef arguments; the sub returns nothing itself.
    ''' </summary>
    Sub GetLoginInfo(ByRef sService As String, ByRef sUserName As String, ByRef sPassword As String, ByRef sLibrary As String, ByRef sProgID As String, ByRef sDatafeedName As String, ByRef sHostName As String, ByRef nTimeout As Short)
    Sub ClearDataQueue()
    Sub UpdateProfile(ByVal sProfilePath As String)
    ''' <summary>
    ''' The result is a String array, and the interface fixes neither its length nor whether it can
    ''' be Nothing.
    ''' </summary>
    Function GetLoadSaveDataSources() As String()
    ''' <summary>
    ''' SetActiveChart and the ChartControl members take ZenveLor.IGalmeLia. SetDataValuesWindow,
    ''' SetCrosshairVisible and SetChartForDragDropStart name IGalmeLia without the namespace
    ''' prefix.
    ''' </summary>
    Sub SetActiveChart(ByVal oChart As ZenveLor.IGalmeLia)
    Sub ChangeSymbolPriority(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nTestPriority As enuSymbolTestPriority)
    Sub ChartControlMaximize(ByVal oChartMaximized As ZenveLor.IGalmeLia)
    Sub ChartControlRestore(ByVal oChart As ZenveLor.IGalmeLia)
    Sub ChartControlMinimize(ByVal oChart As ZenveLor.IGalmeLia)
    Sub ChartControlClose(ByVal oChart As ZenveLor.IGalmeLia)
    Sub ToggleGroup(ByVal oChart As ZenveLor.IGalmeLia)
    Function GetProductInstallPath(ByVal sProduct As String) As String
    Sub DownloadWEBIniFile(ByVal bRetry As Boolean)
    Sub ShowSplash(ByVal bShow As Boolean)
    Sub frmFocusListRefreshData()
    Sub frmFocusListSetFontSize(ByVal fFontSize As Single, ByVal bAdvanceFLEnabled As Boolean)
    Function QuickChartChartSymbol(ByVal sSymbol As String) As Boolean
    Function GetPatternPower() As enuPatternPower
    Sub SetDataValuesWindow(ByVal oChart As IGalmeLia, ByVal dDate As DateTime)
    Sub SetCrosshairVisible(ByVal oChart As IGalmeLia, ByVal bVisible As Boolean)
    Sub InitializeOmniVest()
    Sub TerminateOmniVest()
    Function GetDefaultDataSource() As String
    Sub SetChartForDragDropStart(ByVal oChart As IGalmeLia)
    Function IsIntraDayData() As Boolean
    ''' <summary>
    ''' Receives the same periodicity-and-compression pair used by QueueAnalysis and LoadOTData.
    ''' </summary>
    Sub UpdateBarsLoaded(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Sub InitializeServerScans()
    ''' <summary>
    ''' Takes a trade period, a market date, an update periodicity-and-compression pair and an
    ''' Integer length, and returns a DateTime. Every argument is ByVal, so none is changed for the
    ''' caller.
    ''' </summary>
    Function CalculateBTEndDate(ByVal oTP As INSTradePeriodPC, ByVal dMarketDate As Date, ByVal nUpdatePeriodicity As enuPeriodicity, ByVal nUpdateCompression As Short, ByVal nLenFT As Integer) As DateTime
    ''' <summary>
    ''' Both results come back through the ByRef arguments.
    ''' </summary>
    Sub GetMinPeridicity(ByRef nMinPeriodicity As enuPeriodicity, ByRef nMinCompression As Short)
    ''' <summary>
    ''' sGroup is passed alongside the bAddOptionToSelectedGroup flag, and the Boolean result is the
    ''' only output.
    ''' </summary>
    Function AddOptionSymbolToFocusList(ByVal sSymbol As String, ByVal bAddOptionToSelectedGroup As Boolean, ByVal sGroup As String) As Boolean
    Function CheckConvertCurrentListToEditableList() As Boolean
    Function DataLoadIsPending() As Boolean
    Sub UpdateTradeViewUI()
    ''' <summary>
    ''' The array is ByRef, so the implementation can replace the caller's array.
    ''' </summary>
    Sub UpdatePrivoTraUI(ByRef asPrivoTraMethods() As String)
End Interface
