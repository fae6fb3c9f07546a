''' <summary>
''' Plain data holder whose StateIndex starts at -1 and whose strings start empty.
''' </summary>
Public Class CPrivoTraMarketState

    Public StateIndex As Integer = -1
    Public MarketStateName As String = ""
    Public VBAIndicator As String = ""
    Public MarketSymbol As String = ""

End Class
