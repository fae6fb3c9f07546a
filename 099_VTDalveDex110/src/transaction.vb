''' <summary>
''' A transaction of the account history as the DalveDex service returns it (the members that
''' CTKUtils.TransactionKey reads): its detail names the security and the trade date.
''' </summary>
Public Class transaction
    Public Property Detail As transactionDetail
End Class

Public Class transactionDetail
    Public Property Security As transactionSecurity
    ''' <summary>The trade date as the service writes it.</summary>
    Public Property TradeDate As String
End Class

Public Class transactionSecurity
    Public Property Symbol As String
    ''' <summary>"CS", "OPT" or "FUT" (CTKUtils.SymbolTypeFromString).</summary>
    Public Property SecurityType As String
End Class
