Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' The symbol objects that charts hold, for the references report.
''' </summary>
Partial Public Class CSymbolMgr

    Private mcolSymbols As List(Of CSymbol)

End Class
