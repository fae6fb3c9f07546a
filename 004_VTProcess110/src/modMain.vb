Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTIndicators110
Imports VelnoMex
Imports VTWeb110
Imports VTPatternEngine110
Imports VTStrategyRunnerAPI110
Imports QuariVex
Imports VTGraphs110
Imports VTVBA110

Public Module modMain
	Friend Const PROJECT_NAME As String = "Process Library"
	Friend Const PROJECT_NAME_SHORT As String = "Process"
	Friend Const PROJECT_NAMESPACE As String = "VTProcess110"

	Public Const NATIVEDATASOURCE As String = "Dalriza"

	Public Const COMPRESSION_LOADDATA As Short = 1
	Public Const INI_ITEM_DATE_LAST_TESTSYSTEMS As String = "LastTestSystems Date"
	'************* Declare Global Object Variables *********************

	Public goAnalyzeServer As CAnalyzeServer

	''' <summary>
	''' Created when the module is first used, while the other global objects here stay Nothing
	''' until they are assigned.
	''' </summary>
	Public goSymbolMgr As New CSymbolMgr
	''' <summary>
	''' The main dictionary for all OTDPBase objects that are defined.
	''' </summary>
	Public goOmniScans As COmniScans

	Friend goCOTData As CCOTData

	Friend goSeasonality As CSeasonality

	Public goGraphicalObjects As CGraphicalObjects
	Public goDataServer As CDataServer
	Public goTransform As CTransform
	' The geometry scan servers' client (the leading indicator's clocks), while they are enabled.
	Public goServerScans As CGeometryServer
	Public goDataSymbolObject As CSymbol
	Friend Const COTDATABASE As String = "\Database\cot32.otd"
	Friend Const SEASONALITYDATABASE As String = "\Database\season32.otd"

	Public goUserInterface As IVTUserInterface
	Friend goSecurity As CSecurity

	Friend gbTraceData As Boolean = False		'Trace Time

	''' <summary>
	''' The level comes from the DebugRealTime switch in the application configuration and is off
	''' when no such switch is set.
	''' </summary>
	Friend gtsDebugRealTime As New TraceSwitch("DebugRealTime", "RealTime Tracing")		'Trace the RT calcs

	Public Const RootDate As Date = #1/1/1970#
	Public Const DEF_DATE As Date = #1/1/1998#
End Module
