' Declares the manager's COM-facing interface and the block interface, and adds IVBBaseBlock to
' the partial CStrategyManager, whose members answer by combining results from the loaded
' strategies.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The strategy manager's COM interface and the block-symbol interface that CStrategyManager
''' names in its Implements clauses.
''' </summary>
Public Interface _CStrategyManager
    Function StrategyLoaded(ByVal sStrategy As String) As Boolean
    Function GetStrategyByUniqueId(ByVal sUniqueId As String) As CStrategyBlockBase
    Function GetResult(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bDSS As Boolean) As CVotingResultBase
    Function GetSignals(ByVal oBinReader As System.IO.BinaryReader, ByVal adActualDPDates() As Date, ByVal oConditionsMgr As CConditionManager) As CVotingSignalsBase
    Sub DeleteSymbolOrders(ByVal sProfileName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bRegular As Boolean, ByVal bDSS As Boolean)
End Interface

Public Interface IVBBaseBlock
    ''' <summary>
    ''' The implementation joins each strategy's symbols in key order and keeps duplicates. It
    ''' returns an empty array, not Nothing, when no strategy has symbols.
    ''' </summary>
    Function GetBlockSymbols() As String()
    ''' <summary>
    ''' True when any loaded strategy reports it, and False when no strategies are loaded.
    ''' </summary>
    Function HasAnalysisAcrossMultipleTimeframes() As Boolean
End Interface

Partial Public Class CStrategyManager
    Implements IVBBaseBlock
End Class
