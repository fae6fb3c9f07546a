Option Strict Off
Option Explicit On

''' <summary>
''' The names of the profile's settings (sections and items of its settings), its tables, and
''' the limits and defaults that CProfile uses.
''' </summary>
Public Module modProfileConstants

    ''' <summary>
    ''' Per-power tables are named by appending the power's numeric value to this prefix, so a power
    ''' of 3 maps to PatternStats3.
    ''' </summary>
    Public Const PAT_STATS_TABLE As String = "PatternStats"

    Public Const INI_SECT_TASK_LIST As String = "To Do List"

    Public Const ALLSTRATEGIES As String = "All Strategies"

    Friend Const INI_ITEM_DATE_TEST_PERIOD As String = "Test Period Date"
    Friend Const MAX_STRATEGY_LEN As Integer = 34
    Friend Const MAX_PROFILE_LEN As Integer = 30

    ''' <summary>The table of the profile's timeframes, also the section of their settings.</summary>
    Friend Const PERIODSETTINGS_TABLE As String = "PeriodSettings"
    ''' <summary>Daily bars analysed when the profile sets no other number.</summary>
    Friend Const LIMITBARSDAILYDEFAULT As Integer = 300

    Friend Const LABPROFNAME As String = "Lab"
    Friend Const GAME_PROFILE_NAME As String = "Game"

    Friend Const PROFILE_SECT_DESC As String = "Description"
    Friend Const PROFILE_SECT_GLOBAL As String = "Global"
    Friend Const PROFILE_SECT_GROUPTRADER As String = "GroupTrader"
    Friend Const PROFILE_SECT_ETFTRADER As String = "ETFTrader"

    Friend Const PROFILE_ITEM_DESC As String = "Description"
    Friend Const PROFILE_ITEM_TYPE As String = "Type"
    Friend Const PROFILE_ITEM_MODE As String = "Mode"
    Friend Const PROFILE_GLOBAL As String = "Global"
    Friend Const PROFILE_ITEM_CHARTBOOKPAGE As String = "ChartBookPage"
    Friend Const PROFILE_ITEM_PLOTGROUPCHART As String = "PlotGroupChart"
    Friend Const PROFILE_ITEM_FASTPLOT As String = "FastPlot"
    Friend Const PROFILE_ITEM_PLOTMAINSYMBOLONLY As String = "PlotMainSymbolOnly"
    Friend Const PROFILE_ITEM_RUNSTRATEGIESONGROUPS As String = "RunStrategiesOnGroups"

    Friend Const PROFILE_VOTING_ITEM_SORTFIELD As String = "SortField"
    Friend Const PROFILE_VOTING_ITEM_TOPCHARTS As String = "TopCharts"
    Friend Const PROFILE_VOTING_ITEM_LOOPBACK As String = "LoopBack"
    Friend Const PROFILE_VOTING_ITEM_METHOD As String = "VotingMethod"
    Friend Const PROFILE_VOTING_ITEM_PERCENT As String = "Percentage"
    Friend Const PROFILE_VOTING_ITEM_ANALYZEALL As String = "AnalyzeAll"
    Friend Const PROFILE_VOTING_ITEM_USENEW As String = "UseNewAndReinforced"
    Friend Const PROFILE_VOTING_WEIGHTED As String = "WeightedVoting"

    ''' <summary>The data types of the Columns table of the configuration database (VarType codes).</summary>
    Friend Enum VTDATA_TYPE
        [SINGLE] = 4
    End Enum
End Module
