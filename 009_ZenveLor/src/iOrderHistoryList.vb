Imports System.Runtime.InteropServices

'==========================================================================================
'
<Guid("4B8583B5-88D7-468D-A540-73F2AD3D2B31")> Public Interface IOrderHistoryList
    '======================================================================
    ' Remove all ORDER HISTORY objects from ORDER HISTORY.
    '
    Sub ClearOrders()
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Add the specified ORDER HISTORY item to the ORDER HISTORY 
    ' list.
    '
    Function AddOrder(ByVal oOrderHist As IOrder) As Integer
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Remove the specified ORDER HISTORY from the ORDER HISTORY list.
    '
    Sub RemoveOrder(ByVal oOrderHist As IOrder)
    '
    '----------------------------------------------------------------------

    ''======================================================================
    ' Remove the specified ORDER HISTORY from the ORDER HISTORY list.
    '
    Sub RemoveOrderAt(ByVal nIndex As Integer)
    '
    '----------------------------------------------------------------------

    ''======================================================================
    ' Gets the index of the specified ORDER HISTORY object in the ORDER 
    ' HISTORY list.
    '
    Function IndexOfOrder(ByVal oOrderHist As IOrder) As Integer
    '
    '----------------------------------------------------------------------


    '======================================================================
    ' Returns the ORDER HISTORY item matching the order number.
    ' This call is used internally to post messages to COM.
    '
    Function GetOrderByNumber(ByVal sOrderNumber As String) As IOrder
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns a COLLECTION of ORDER HISTORY matching the based on the
    ' account name. 
    '
    Function OrdersByAccount _
     (ByVal sAccountNumber As String) As List(Of IOrder)
    '
    '----------------------------------------------------------------------



    ''======================================================================
    ' Bulk access to ORDER HISTORY items.
    '
    Property Order(ByVal nIndex As Integer) As IOrder
    ''' <summary>
    ''' This is a list view of the same items reached one at a time through Order(nIndex).
    ''' IndexOfOrder gives the index for RemoveOrderAt, and GetOrderByNumber finds an item by
    ''' order number instead.
    ''' </summary>
    ReadOnly Property Orders() As List(Of IOrder)
    ''' <summary>
    ''' Loops over Order(nIndex) should be bounded by this count.
    ''' </summary>
    ReadOnly Property NumOrders() As Integer
End Interface
