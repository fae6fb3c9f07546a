' Declares the nested types of CBlockStops: a settings record for a re-entry execution with
' per-parameter optimization ranges, enums for trade side and for entry, exit and re-entry
' execution modes, a private signal state, and a record holding one position's bars, prices and
' stops.
Option Strict Off
Option Explicit On

Imports System
Imports ZenveLor.VTBaseGeneral
Imports ZenveLor.PublicFunctions
Imports ZenveLor.VTBaseStructs
Imports ZenveLor.VTBaseEnums
Imports ZenveLor.VTReportBaseEnums
Imports ZenveLor
Imports VTUtilities110.UBasicStatistics
Imports VTUtilities110.UTradingStatistics
Imports VTUtilities110.UBaseMath
Imports VTGraphs110
Imports VTLanguage110.LanguageFunctions
Imports VTLanguage110
Imports VBFixesUtilities110.VBFixedStringS
Imports VTVotingEngineResource110.Resources
Imports VTReportingEngine110

Partial Public Class CBlockStops
	Inherits CStrategyBlockBase
	Implements IDisposable, System.Runtime.Serialization.ISerializable

    Friend Structure TypeReEntryExecution
           Dim msName As String             'Execution Name
           Dim mnExecution As enumReEntryExecution
		Dim mnOptimizeBy As ZenveLor.enuCalculationType
           Dim bEnabled As Boolean 'Enabled flag
           Dim bOptimize As Boolean
           Dim mnNumParam As Integer 'Actual number of parameters
           ''' <summary>
           ''' These six arrays are parallel, one slot per parameter at the same index. As structure
           ''' fields they start as Nothing and must be sized with ReDim before use.
           ''' </summary>
           Dim abOptimize() As Boolean 'Optimization parameter
           Dim afMinParam() As Single 'Minumum parameter value
           Dim afMaxParam() As Single 'Maximum parameter value
           Dim afIncParam() As Single 'Increment value
           Dim afOptParam() As Single
           Dim afDefParam() As Single
       End Structure

       Friend Enum enumEnterTrades
		enuLongs
		enuShorts
		enuBoth
       End Enum

       ''' <summary>
       ''' No member has an explicit value, so each enum here numbers its members from zero in
       ''' declaration order. Reordering or inserting members changes those numbers.
       ''' </summary>
       Friend Enum enumEntryExecution
           enuStopMarketDisabled
           enuMarketOnClose
           enuMarketOnOpen
           enuMarketRange
           enuLimitRange
           enuSWLevel
       End Enum

       Public Enum enumExitExecution
           enuMarketOnClose
           enuMarketOnOpen
           enuStopMarket
           enuMarketOnCloseThruStop
           enuMarketReversal
       End Enum

       ''' <summary>
       ''' The long and short sides each have the same four states: in position, pending entry,
       ''' pending exit and re-entry.
       ''' </summary>
       Private Enum enuSignalState
           None
           InLong
           PendingLong
           PendingExitLong
           ReEntryLong
           InShort
           PendingShort
           PendingExitShort
           ReEntryShort
       End Enum

       Friend Enum enumReEntryExecution
           enuNone
           enuReEnter
           enuReverse
       End Enum

       Friend Structure tPSTD
           Dim nRec As Integer
           Dim nBarSigEntry As Integer
           Dim nBarSigExit As Integer
           Dim nBarEntry As Integer
           Dim nBarExit As Integer
           Dim sigExit As Integer
           Dim fPrcEntry As Single
           Dim fLossLevel As Single
           Dim sLossStop As String
           Dim fProfitLevel As Single
           Dim sProfitStop As String
           ''' <summary>
           ''' Stop names, levels and active flags are parallel arrays indexed by stop, with
           ''' nNumStops as the count.
           ''' </summary>
           Dim asStops() As String
           Dim afStopLevels() As Single
           Dim abStopActive() As Boolean
           Dim nNumStops As Integer
       End Structure

   End Class
