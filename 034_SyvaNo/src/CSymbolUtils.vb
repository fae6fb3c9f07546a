Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor

''' <summary>Symbol helpers of the broker clients.</summary>
Public Class CSymbolUtils

    ''' <summary>
    ''' The leg symbols of a stock or futures spread written as its legs joined by "-" (for example
    ''' "ESH5-ESM5" gives ESH5 and ESM5); no legs for any other symbol.
    ''' </summary>
    Public Shared Function GetSpreadSymbols(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As List(Of String)
        Dim colLegs As New List(Of String)
        If nSymbolType <> enuSymbolType.enuSymbolTypeStockSpread AndAlso nSymbolType <> enuSymbolType.enuSymbolTypeFutureSpread Then Return colLegs
        Dim asLegs() As String = sSymbol.Split("-"c)
        If asLegs.Length = 2 AndAlso asLegs(0).Length > 0 AndAlso asLegs(1).Length > 0 Then colLegs.AddRange(asLegs)
        Return colLegs
    End Function

End Class
