Option Strict Off
Option Explicit On

''' <summary>
''' Builds a plug-in from its "Part.Class" name. The host hands one to CBaseLib.InitSDK.
''' </summary>
Public Delegate Function DelegateCreatePlottable(ByVal sProgID As String) As CPlottableBase
''' <summary>
''' Loads the strategy a strategy-block plug-in names, and returns the instance to use.
''' </summary>
Public Delegate Function DelegateLoadPlottableStrategyBlock(ByVal oPlottable As CPlottableBase) As CPlottableBase

''' <summary>
''' Globals shared by the libraries that import ZenveLor.
''' </summary>
Public Module modMain
    ''' <summary>
    ''' Set by CBaseLib.InitSDK; Nothing until the host has registered its factory.
    ''' </summary>
    Public gdelCreatePlottable As DelegateCreatePlottable
    Public gdelLoadPlottableStrategyBlock As DelegateLoadPlottableStrategyBlock
    ''' <summary>
    ''' True while automated tests drive the program.
    ''' </summary>
    Public gbAutoTesting As Boolean
    ''' <summary>
    ''' The host's mouse pointer and progress display, set by CBaseLib.InitError.
    ''' </summary>
    Public goMouse As INSMouse
    Public goProcess As IOTProcessStatus
    ''' <summary>
    ''' The host's data server, through which plottables reach real-time data.
    ''' </summary>
    Public goIDataServer As IDataServer
    ''' <summary>
    ''' The voting engine library, set by its InitVotingEngine.
    ''' </summary>
    Public goIVotingEngineLib As IVotingEngineLib
End Module
