Option Strict Off
Option Explicit On

Partial Public Class CGlobals

    ''' <summary>
    ''' The folder of the symbol databases, ExchangeInfo.otd among them (065, 004): the program
    ''' folder's Database\ unless the start sets another.
    ''' </summary>
    Public SymbolDir As String = modAppUtils.AppPath & "\Database"
End Class
