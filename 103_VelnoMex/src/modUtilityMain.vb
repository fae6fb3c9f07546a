Option Strict Off
Option Explicit On

Imports System.Threading


''' <summary>
''' Public module, so each field is one process-wide instance shared by every thread. Nothing in
''' this file locks access to them.
''' </summary>
Public Module modUtilityMain

    'Globally defined assembly (project) name and namespace

    Friend Const PROJECT_NAME As String = "Utility"
    ''' <summary>
    ''' PROJECT_NAME and PROJECT_NAME_SHORT hold the same value, so code choosing one should not
    ''' rely on them differing.
    ''' </summary>
    Friend Const PROJECT_NAME_SHORT As String = "Utility"
    Friend Const PROJECT_NAMESPACE As String = "VelnoMex"

    'Assembly(ies) used by pUtility (prior to the change to late binding)
    'Do not add unless they get moved with the classes in the Utility_New assembly
    'Do not add unless there is no way to move the classes back to VTBase_New Assembly
    'See modGlobals_VTBase for Globally defined objects. Duplicate Object here is bad, also
    'a bit misleading as to what object you're actually using in the ErrHandler method
    'defined in this Assembly (pUtility_New)

    Public goGlobals As CGlobals

    ''' <summary>
    ''' Fields declared without New stay Nothing until other code assigns them. Callers must not
    ''' assume they are set.
    ''' </summary>
    Public goVote As IStrategyManager

    Public goTradePeriodMgr As ITradePeriodMgr

    Public goProfileIni As CIni

    Public goWorld As ZenveLor.IWorld

    ''' <summary>
    ''' The current profile; the program also hands it out as goWorld.
    ''' </summary>
    Public goProfile As CProfile

    ''' <summary>
    ''' Seconds an internet request may take (CInet takes the larger of this and its own).
    ''' </summary>
    Public gnInternetTimeout As Integer = 10

    Public goBrokerManager As ZenveLor.IBrokerManager
    Public goAlertManager As ZenveLor.IAlertManager

    Public goMainWindow As ZenveLor.IWindowInfo

    Public goChartTemplateManager As ZenveLor.IChartTemplateManager

    Public goEasySetupManager As ZenveLor.IEasySetupManager

    Public goOmniDataDownload As ZenveLor.IOmniDataDownload

    Public goOmniDataBatchDownload As ZenveLor.IOmniDataBatchDownload

    Public goOptionsDataManager As ZenveLor.IOptionsDataManager

    Public goOmniScans As ZenveLor.IOmniScans

    Public goOTProcessCallback As ZenveLor.IOTProcessCallback

    Public goEventProcessingManager As CEventProcessingManager

    'Prototype frmThreadSynch is launched as soon as the pUtility assembly is loaded, so as a result, the Utility.frm file added to APBase causes the frmThreadSynch handler to be hooked twice - once because of this VB6 behavior, and once by the code in modGlobals_VTBase
    Public gfrmThreadSynch As New frmThreadSynch


    Public goStrategyRunnerManager As ZenveLor.IStrategyRunnerManager


    Public goMarketScans As ZenveLor.IMarketScans

    ''' <summary>
    ''' Starts unsignaled. As a manual-reset event it stays signaled after Set, so every later wait
    ''' returns at once until Reset.
    ''' </summary>
    Public goCheckEntitlementsFinished As New System.Threading.ManualResetEvent(False)

    Public goRTTracing As CTracing
    Public goOptionsDataTracing As CTracing

End Module
