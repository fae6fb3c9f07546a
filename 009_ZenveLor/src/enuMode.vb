Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Purpose: Application modes
''' </summary>
<Guid("51C281AA-3A0D-4762-9CDF-777AB8B0F33C")>
Public Enum enuMode
    'All coding will default to AUTO_MODE regardless of what the actual entry mode is.
    STARTUP_MODE = 0 'default value only in case it gets set incorrectly.
    ''' <summary>
    ''' Numbered by position, from REAL_MODE 1 to HOT_STRATEGY_FINDER_MODE 11; inserting a mode
    ''' renumbers every later one.
    ''' </summary>
    REAL_MODE
    LAB_MODE
    GAME_MODE
    AUTO_MODE
    WELCOME_MODE
    MARKET_MODE
    SIGNALS_MODE
    TRADES_MODE
    REMOTE_MODE
    SIMULATION_MODE

    HOT_STRATEGY_FINDER_MODE

    ''' <summary>
    ''' Modes of other editions that 089 CyraLia's chart code tests for; this program never
    ''' enters them, so their branches never run.
    ''' </summary>
    DAILY_ANALYSIS = 100
    PATTERN_EDITOR
    Edit
    Formula
    Intraday
    Lite
    Test
    eEquityCurveMode
    ePerformanceCurveMode
    enuModeAnalysis
    enuModeDebug
    enuModeEngine
    enuModeMutualFundManager
    enuModePravahan2
    enuModePravahan3
    enuModeTechnicalAnalysis
    enuModeTest
    enuModeVertedge
    enuModeVerthedge
    modeEdit
    modeFTICE
    modeLetterSend
    modeStudy
    nMODE_DEALPRINTING
    nMODE_ELEMENTS
    nMODE_PRINTING
    ' The editions' own modes that 100 VTTradeThrottle110 tests for (equity, forex and gold
    ' editions, their replays, production); never entered here.
    Equity
    Forex
    Gold
    EquityReplay
    OptionsReplay
    ModeProduction
End Enum
