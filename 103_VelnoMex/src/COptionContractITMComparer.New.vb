Option Strict Off
Option Explicit On

''' <summary>
''' The comparer of the in-the-money order at a stock price (092 COptionable sorts its chains by
''' it); the class itself had no way to take the price.
''' </summary>
Partial Public Class COptionContractITMComparer

    Public Sub New(ByVal fStock As Single)
        mfStock = fStock
    End Sub

End Class
