Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading

Imports ZenveLor.modOTError
Imports ZenveLor.modCollections


Module modBrokerageEngine
    Friend Const PAPER_BROKER As String = "Paper"
    Friend Const SIMULATION_BROKER As String = "Simulation"
    Friend Const LAB_PAPER_BROKER As String = "SimulationMode"
    Friend Const GAME_PAPER_BROKER As String = "Paper-GameMode"
    Friend Const MB_TRADING As String = "MB Trading"
    Friend Const INTERACTIVE_BROKERS As String = "Interactive Brokers"
    Friend Const GXTRADER_IB As String = "GXTrader"
    Friend Const DALVEDEX As String = "DalveDex"

    Friend goTradeViewForm As frmTradeView
    Friend goTradeViewUILock As Mutex

    Friend goStrategyRunnerAPI As StrategyRunner.StrategyRunnerAPI

    ''' <summary>
    ''' The licence object of this library (its Authorized* answers decide which live brokers exist);
    ''' CBrokerManager.Initialize creates and initializes it when it is not there yet.
    ''' </summary>
    Friend goSecurity As VTIndi110.CSecurity

    ' Where CBrokerManager notes in the Brokerage database's INI when the portfolio was last updated.
    Friend Const INI_SECTION_LOG As String = "Log"
    Friend Const INI_ITEM_PORTFOLIO_UPDATED As String = "PortfolioUpdated"

    ' The portfolio and program database of the 5.x client (under the program folder), imported
    ' once into the Paper broker and the alerts when the portfolio file is still there.
    Friend Const OLD_PORTFOLIO_PATH As String = "\Portfolio.mdb"
    Friend Const OLD_OTDB_PATH As String = "\OT.mdb"

    Friend Const THREAD_NAME_SOUND As String = "Contoso : Alert Sound Thread"

#Region "Data Collect"
    ''' <summary>
    ''' The mask is 16 Or 1 Or 2 Or 4 Or 8 = 31, so And with it keeps only alert bits. Constants may
    ''' reference ones declared below.
    ''' </summary>
    Friend Const SIG_ALERT_MASK As Integer = SIG_ALERT_PENDING Or SIG_ALERT_ENTRY Or _
     SIG_ALERT_REINFORCED Or SIG_ALERT_PENINGEXIT Or SIG_ALERT_SIGEXIT

    ''' <summary>
    ''' Each flag is a distinct bit; a new flag needs an unused bit, such as 32, and must also be
    ''' added to the mask.
    ''' </summary>
    Friend Const SIG_ALERT_PENDING As Integer = 16
    Friend Const SIG_ALERT_ENTRY As Integer = 1
    Friend Const SIG_ALERT_REINFORCED As Integer = 2
    Friend Const SIG_ALERT_PENINGEXIT As Integer = 4
    Friend Const SIG_ALERT_SIGEXIT As Integer = 8


#End Region

End Module
