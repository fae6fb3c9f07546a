' Kinds of broker history entries, numbered from 1 (Bought) through 7 (Other); 0 matches no
' member.
Imports System.Runtime.InteropServices

<Guid("F7EFDCFE-3791-4B4D-8347-EC396D3830E2")> _
Public Enum enuBrokerHistory
    enuBrokerHistoryBought = 1
    enuBrokerHistorySold
    enuBrokerHistoryCashDividend
    enuBrokerHistoryCredit
    enuBrokerHistoryMargin
    enuBrokerHistoryOrderFlowRebate
    enuBrokerHistoryOther
End Enum
