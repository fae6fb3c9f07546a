Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Enumerates the different transactions that can be done.
''' </summary>
<Guid("EEC4D318-EAFA-4AED-81AC-671C44FA1101")>
Public Enum enuOrderTransactions
    ''' <summary>
    ''' Only 1 to 4 name trades; 5 and 6 describe order or position state instead.
    ''' </summary>
    enuOrderTransactionsBuy = 1
    enuOrderTransactionsSell = 2
    enuOrderTransactionsSellShort = 3
    enuOrderTransactionsCover = 4

    'None is used only to mark orders as pending
    enuOrderTransactionsNone = 5

    'InLong is used to indicate the position is part of an existing long position
    enuOrderTransactionsInLong = 6
End Enum
