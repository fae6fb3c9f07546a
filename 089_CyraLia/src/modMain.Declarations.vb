Module modMain
    Friend Const PROJECT_NAME As String = "Core Library"
    Friend Const PROJECT_NAME_SHORT As String = "Core"
    Friend Const PROJECT_NAMESPACE As String = "CyraLia"

    ''' <summary>
    ''' Structures copy by value, so changing a field on a copy taken from a list or from a
    ''' Commodity leaves the stored record untouched.
    ''' </summary>
    Structure SymbolList
        Dim sName As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sSymbol As String
        Dim sBaseSym As String
        Dim sGroup As String
        Dim nTradeSession As Integer
        Dim nType As ZenveLor.enuSymbolType
    End Structure

    Structure Commodity
        Dim tSymbol As SymbolList
        Dim nContractSize As Integer
        Dim dTickSize As Double
        Dim dPip As Double        'since pips could vary v slightly
        Dim fMargin As Double
        Dim sDaySession As String
        Dim sNigntSession As String
        Dim sBrokerRoute As String
        Dim sTradingMonths As String
        Dim fPfactor As Double
        Dim sFNDay As String
        Dim dFnDay As Date
        Dim fTypical As Double
        Dim sLastTradingDay As String
        Dim sQuotedIn As String
        Dim nSpread As Integer
    End Structure

    Public Const NATIVEDATASOURCE As String = "Dalriza"
    Public Const OMNIDATAEODSOURCE As String = "OmniData"

    ''' <summary>
    ''' Created the first time the module is touched and shared by every caller in the project.
    ''' </summary>
    Public goChartBook As New CBook

    'project-wide variable
    Friend goBaseLib As ZenveLor.CBaseLib
    Friend goVotingEngineLib As VTVotingEngine110.CVotingEngineLib
    Friend goPatternEngineLib As VTPatternEngine110.CPatternEngineLib
    Friend goPatternMgr As VTPatternEngine110.CPatternManager
    Friend goSecurity As CSecurity
    Friend glChartCounter As Integer
    Friend goChartTemplateMgr As CChartTemplateMgr
    ''' <summary>The trade scope manager (084's own reference is Friend to it); the start sets both.</summary>
    Friend goTradeScopeMgr As VTVotingEngine110.CTradeScopeManager

    Friend mfrmPatternExamples As frmPatternExamples

    ''' <summary>
    ''' ShellExecuteA is the ANSI entry point, so paths and parameters are converted to the system
    ''' code page. Per Win32, a return value above 32 means success.
    ''' </summary>
    Friend Declare Function ShellExecute Lib "shell32.dll" Alias _
        "ShellExecuteA" (ByVal hWnd As Integer, _
        ByVal lpOperation As String, ByVal lpFile As String, _
        ByVal lpParameters As String, ByVal lpDirectory As String, _
        ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' PostMessage only queues the message and returns at once, without waiting for the window to
    ''' handle it. A zero return means the post failed.
    ''' </summary>
    Friend Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    '---------------------------------------------------------------------------------
    '                                  BACKGROUND
    '---------------------------------------------------------------------------------
    'Deprecated. The working directory now depends on which environment/user you work in.
    'See the descriptors defined in CEnvironment class

    Friend Const INI_TABLE As String = "INI"        'table in RECDB where the INI file will be stored

    Friend Const INI_DB As String = "\VelmeVik.otd"   'deprecated

    '---------------------------------------------------------------------------------
    '                                  STRATEGY
    '---------------------------------------------------------------------------------
    Friend Const ALLSTRATEGIES As String = "All Strategies"

    'Deprecated. See ENV and strategy class for consts related to strategy
    Friend Const STRATEGY_DIR As String = "\Strategies"      'binaries 
    Friend Const STRATEGY_EXTENSION As String = ".ots"       'strategy extension

    'limit strategy length to MAXFILELEN - (STRATEGY_DIR + STRATEGY_EXTENSION)
    Friend Const MAX_STRATEGY_LEN As Integer = 34

    '---------------------------------------------------------------------------------
    '                                  PROFILE
    '---------------------------------------------------------------------------------
    Friend Const PROFILE_DIR As String = "\Profiles"       'binaries
    Friend Const PROFILE_EXTENSION As String = ".vtp"      'extension
    '---------------------------------------------------------------------------------
    '                                  RESULTS
    '---------------------------------------------------------------------------------
    Friend Const RESULTS_DIR As String = "\RESULTS"        'directory id, binaries
    Friend Const RESULTS_EXTENSION As String = ".otr"      'extension (run result files only)

    '---------------------------------------------------------------------------------
    '                                  CUSTOMER SYMBOLS
    '---------------------------------------------------------------------------------
    Friend Const TRADEPLANS_DIR As String = "\TradePlans"
    Friend Const TRADEPLANS_EXTENSION As String = ".ott"

    '---------------------------------------------------------------------------------
    '                                  VBA
    '---------------------------------------------------------------------------------
    Friend Const VBA_DIR As String = "\VBA"
    ''' <summary>
    ''' Directory names begin with a backslash so they can be appended directly to a base folder
    ''' path.
    ''' </summary>
    Friend Const CHARTTEMPLATE_DIR As String = "\ChartTemplates"
    ''' <summary>
    ''' Extensions include the leading dot and are appended straight to the file name.
    ''' </summary>
    Friend Const TEMPLATEEXTENSION As String = ".vtd"
    ''' <summary>
    ''' Midnight with no date part is 1 Jan 0001 00:00, the same as an unassigned Date, so a Date
    ''' field that was never set compares equal to this value.
    ''' </summary>
    Friend Const DATE_INVALID As Date = #12:00:00 AM#
    Friend Const OTWEBINI As String = "\Database\VTWeb.ini"    'deprecated

    '============================================================
    '               Start definitions of INI entries
    '============================================================
    '-------------------
    'INI section: General
    Public Const INI_SECT_GENERAL As String = "General"
    '-------------------
    'INI section: Data Settings
    Public Const INI_SECT_OPTIONS As String = "Options"
    ''' <summary>
    ''' INI files store values under these exact key strings, so renaming one makes settings already
    ''' saved unreachable.
    ''' </summary>
    Public Const INI_ITEM_OPTIONS_DEFCOUNTRY As String = "Default Country"
    Public Const INI_ITEM_OPTIONS_DEFEXCHANGE As String = "Default Exchange Name"
    Public Const INI_ITEM_OPTIONS_COUNTRYSYMDB As String = "CountrySymbolsDB"
    '============================================================
    '                   End definitions of INI entries
    '============================================================

End Module
