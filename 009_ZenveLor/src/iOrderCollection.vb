Imports System.Runtime.InteropServices

'======================================================================================
'
<Guid("BCBA00CB-5029-4464-817D-931616D95EA7")> Public Interface IOrderCollection
    '======================================================================
    ' Remove all Orders from the collection.
    '
    Sub ClearOrders()
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Remove the specified ORDER.  
    '
    Sub RemoveOrder(ByVal sOrderNumber As String)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns true if the collection contains an order with a matching
    ' sOrderNumber; false otherwise.
    '
    Function ContainsOrder(ByVal sOrderNumber As String) As Boolean
    '
    '----------------------------------------------------------------------


    '======================================================================
    ' Returns true if the collection contains a order with a matching
    ' sSymbol; false otherwise.
    '
    Function ContainsOrders( _
        ByVal sAccountName As String, _
         ByVal sSymbol As String, _
         ByVal sCountry As String, _
         ByVal sExchange As String, _
         ByVal nSymbolType As enuSymbolType) As Boolean
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns true if the collection contains a order with a matching
    ' underlying symbol; false otherwise.
    '
    Function ContainsOrdersByUnderlyer( _
        ByVal sAccountName As String, _
         ByVal sSymbol As String, _
         ByVal sCountry As String, _
         ByVal sExchange As String, _
         ByVal nSymbolType As enuSymbolType) As Boolean
    '
    '----------------------------------------------------------------------


    '======================================================================
    ' Add the specified ORDER.  A check is done to ensure that a order 
    ' with a matching sOrderNumber doesn't already exist.
    '
    ' An exception is thrown if an order with a matching sOrderNumber
    ' already exists.
    '
    Sub AddOrder(ByVal sOrderNumber As String, _
            ByVal oOrder As IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns a COLLECTION of orders matching the based on the sAccountName 
    ' parameter.  
    ' This call is used at times to create reports based on symbol.
    '
    ''' <summary>
    ''' Create a collection of objects which implement the IOrder interface.
    ''' </summary>
    Function OrdersByAccount(ByVal sAccountName As String) As List(Of IOrder)
    '
    '----------------------------------------------------------------------


    '======================================================================
    ' Returns the order matching the order token.
    ' This call is used internally to post messages to COM.
    '
    Function OrderByToken(ByVal sOrderToken As String) As IOrder
    '
    '----------------------------------------------------------------------


    '======================================================================
    ' Returns a COLLECTION of orders matching the based on the 
    ' sAccountName parameter.  This call is used at times to create
    ' reports based on symbol.
    '
    ''' <summary>
    ''' Create a collection of objects which implement the IOrder interface.
    ''' </summary>
    Function OrdersBySymbol( _
            ByVal sAccountName As String, _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As enuSymbolType _
            ) As List(Of IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns a COLLECTION of orders matching the based on the 
    ' sAccountName parameter.  This call is used at times to create
    ' reports based on symbol.
    '
    ''' <summary>
    ''' Create a collection of objects which implement the IOrder interface.
    ''' </summary>
    Function OrdersBySymbol( _
            ByVal sAccountName As String, _
            ByVal sSymbol As String, _
            ByVal sCountry As String _
            ) As List(Of IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns a COLLECTION of orders matching the based on the 
    ' sAccountName parameter.  This call is used at times to create
    ' reports based on underlying symbol.
    '
    ''' <summary>
    ''' Create a collection of objects which implement the IOrder interface.
    ''' </summary>
    Function OrdersByUnderlyer( _
            ByVal sAccountName As String, _
            ByVal sSymbol As String, _
             ByVal sCountry As String, _
             ByVal sExchange As String, _
             ByVal nSymbolType As enuSymbolType _
            ) As List(Of IOrder)
    '
    '----------------------------------------------------------------------

    ''' <summary>
    ''' Create a collection of objects which implement the IOrder interface.
    ''' </summary>
    Function ExecutedOrdersByUnderlyer( _
    ByVal sAccountName As String, _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal dStartDate As Date _
    ) As List(Of IOrder)

    '======================================================================
    ' VBA VB6 listing format and V3.1 compatibility.
    '
    ''' <summary>
    ''' This call is used at times to create reports based on symbol.  An
    ''' array object is passed which then gets allocated to fit the
    ''' resulting orders requested.  
    ''' </summary>
    Function OrdersVB6( _
            ByVal sAccountName As String, _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As enuSymbolType, _
            ByRef aoOrders As IOrder() _
            ) As Integer
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Passes back the symbols found in the Order collection
    '
    Function GetSymbols( _
        ByVal sAccountName As String, _
        ByRef asSymbols As String(), _
        ByRef asCountries As String(), _
        ByRef asExchanges As String(), _
        ByRef anSymbolTypes As enuSymbolType() _
        ) As Integer
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Gets/Sets by hash key.
    '
    Property Order(ByVal sOrderNumber As String) As IOrder
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Return a bulk reference to Orders.
    '
    ReadOnly Property Orders() As List(Of IOrder)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Get the number of orders.
    '
    ReadOnly Property NumOrders() As Integer
    '
    '----------------------------------------------------------------------

End Interface
