Imports System.Runtime.InteropServices

'======================================================================================
'     
<Guid("763E90D5-51F4-4355-A93C-8570186D6E66")> Public Interface IOrderEventsNotify
    '======================================================================
    ' An ORDER was submitted and posted into ORDER.
    '
    Sub OrderSubmitted(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was acknowledged.
    '
    Sub OrderAcknowledged(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was executed and removed from ORDER, added to HISTORY.
    '
    Sub OrderExecuted(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was executing 
    '
    Sub OrderExecuting(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was replaced.
    '
    Sub OrderReplacePlaced(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER replace was rejected.
    '
    Sub OrderReplaceRejected(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was removed from ORDER.
    '
    Sub OrderRemoved(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER could not be submitted.
    '
    Sub OrderSubmissionError(ByVal oOrder As IOrder, _
                        ByVal sError As String)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was added to ORDER HISTORY.
    '
    Sub OrderHistoryAdded(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An ORDER was removed from ORDER HISTORY.
    '
    Sub OrderHistoryRemoved(ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    ReadOnly Property Name() As String

End Interface
