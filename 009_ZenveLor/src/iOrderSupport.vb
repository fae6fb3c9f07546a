Imports System.Runtime.InteropServices

''' <summary>
''' Holds two tables: per-account balances, and per-symbol-type order-type support. Each
''' order-type entry carries its own allowed actions, routes, time-in-force values and
''' time-trigger flag, all set together by AddOrderTypeSupport and removed as a whole by
''' RemoveOrderTypeSupport.
''' </summary>
<Guid("56D1DDD4-C8BF-469C-9B25-695EB4AEABD1")> Public Interface IOrderSupport

    ''==========================================================================================================
    ''   Account support.
    ''
    ''----------------------------------------------------------------------------------------------------------

    ''==========================================================================================================
    '''' <summary>
    '''' Adds an entry to the list of accounts to which this user has access as well as setting the initial support. 
    '''' </summary>
    Sub AddAccountSupport( _
        ByVal sAccountName As String, _
        ByVal dMargin As Double, _
        ByVal dCurrentEquity As Double, _
        ByVal dCurrentBuyingPower As Double, _
        ByVal dStartingBalance As Double, _
        ByVal dAllocated As Double)

    ''' <summary>
    ''' One call adds many symbols under a single symbol type. IsEasyToBorrow tests symbol and
    ''' type together, so symbols of different types need separate calls.
    ''' </summary>
    Sub AddToEasyToBorrowList(ByVal listSymbols As List(Of String), ByVal nSymbolType As enuSymbolType)

    '''' <summary>
    '''' Removes an entry from the list of accounts to which this user has access. 
    '''' </summary>
    Sub RemoveAccountSupport(ByVal sAccountName As String)

    ''' <summary>
    ''' Get account name for account at index 
    ''' </summary>
    ''' <param name="nIndex">Index</param>
    ''' <returns>Account name</returns>
    ''' <remarks></remarks>
    Function GetAccountName(ByVal nIndex As Integer) As String

    ''' <summary>
    ''' Get account names as an array
    ''' </summary>
    ''' <param name="asAccountNames">Array of strings which holds account names</param>
    ''' <returns>Number of account names</returns>
    ''' <remarks></remarks>
    Function GetAccountNames(ByRef asAccountNames() As String) As Integer

    ''' <summary>
    ''' Gets account support fields. 
    ''' </summary>
    ''' <remarks></remarks>
    Sub GetAccountSupport( _
        ByVal sAccountName As String, _
        ByRef dMargin As Double, _
        ByRef dCurrentEquity As Double, _
        ByRef dCurrentBuyingPower As Double, _
        ByRef dStartingBalance As Double, _
        ByRef dAllocated As Double)

    ''' <summary>
    ''' Gets account support fields. 
    ''' </summary>
    ''' <remarks></remarks>
    Sub GetAccountSupportByIndex( _
        ByVal nIndex As Integer, _
        ByRef dMargin As Double, _
        ByRef dCurrentEquity As Double, _
        ByRef dCurrentBuyingPower As Double, _
        ByRef dStartingBalance As Double, _
        ByRef dAllocated As Double)

    ''' <summary>
    ''' Returns whether or not the specified account is supported.
    ''' </summary>
    ''' <param name="sAccountName">The account name.</param>
    ''' <returns>Returns whether an account is supported.</returns>
    ''' <remarks></remarks>
    Function IsAccountSupported(ByVal sAccountName As String) As Boolean

    ''' <summary>
    ''' Returns whether or not the specified symbol is easy toborrow.
    ''' </summary>
    ''' <param name="sSymbol">The symbol name.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    ''' <returns>Returns whether an symbol is supported.</returns>
    ''' <remarks></remarks>
    Function IsEasyToBorrow(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As Boolean


    ''==========================================================================================================
    ''   Order parameters supportedE.g. MOC/MOO, Pref based orders, stop limit order. tTRADE_RESTRICTION.
    ''
    ''----------------------------------------------------------------------------------------------------------

    ''==========================================================================================================
    '''' <summary>
    '''' Sets the allowable ORDER TYPES.
    '''' </summary>
    Sub AddOrderTypeSupport( _
        ByVal nSymbolType As enuSymbolType, _
        ByVal nOrderType As IOrder.enuOrderType, _
        ByVal anOrderActions As IOrder.enuOrderAction(), _
        ByVal asOrderRoutes As String(), _
        ByVal anOrderTIFs As IOrder.enuTimeInForce(), _
        Optional ByVal bAllowTimeTrigger As Boolean = False)
    '''' <summary>
    '''' Remove a tTRADE_RESTRICTION entry from the SYMBOL TYPE.
    '''' </summary>
    Sub RemoveOrderTypeSupport( _
      ByVal nSymbolType As enuSymbolType, _
      ByVal nOrderType As IOrder.enuOrderType)


    ''==========================================================================================================
    ''   Symbol Type validity.
    ''
    ''----------------------------------------------------------------------------------------------------------

    Function IsOrderTypeSupported( _
        ByVal nSymbolType As enuSymbolType, _
        ByVal nOrderType As IOrder.enuOrderType) As Boolean

    ''' <summary>
    ''' This checks an action within one order type's entry; an action allowed for one order
    ''' type says nothing about another.
    ''' </summary>
    Function IsOrderActionSupported( _
        ByVal nSymbolType As enuSymbolType, _
        ByVal nOrderType As IOrder.enuOrderType, _
        ByVal nOrderAction As IOrder.enuOrderAction) As Boolean

    ''' <summary>
    ''' Routes are given as name strings, the same form IRouteCollection uses as its key.
    ''' </summary>
    Function IsOrderRouteSupported( _
         ByVal nSymbolType As enuSymbolType, _
         ByVal nOrderType As IOrder.enuOrderType, _
         ByVal sOrderRoute As String) As Boolean

    ''' <summary>
    ''' This is checked per symbol type and order type, like the action and route checks above.
    ''' </summary>
    Function IsOrderTIFSupported( _
         ByVal nSymbolType As enuSymbolType, _
        ByVal nOrderType As IOrder.enuOrderType, _
        ByVal nOrderTIF As IOrder.enuTimeInForce) As Boolean

    ''' <summary>
    ''' This corresponds to the bAllowTimeTrigger argument given to AddOrderTypeSupport for the
    ''' same symbol type and order type.
    ''' </summary>
    Function IsTimeTriggerSupported( _
    ByVal nSymbolType As enuSymbolType, _
    ByVal nOrderType As IOrder.enuOrderType) As Boolean

    Function IsOptionTypeCondition( _
            ByVal nSymbolType As enuSymbolType, _
            ByVal oCondition As ITradeCondition) As Boolean

    ''' <summary>
    ''' The index runs over the order types registered for nSymbolType;
    ''' NumSupportedOrderTypes(nSymbolType) gives the count.
    ''' </summary>
    Function GetOrderType(ByVal nSymbolType As enuSymbolType, _
                                   ByVal nIndex As Integer) As IOrder.enuOrderType
    '
    '----------------------------------------------------------------------------------------------

    'tTRADE_RESTRICTION
    'The name was changed to tOrderTypeSupport, and a great deal was changed out,
    'but this is the basic case.

    Function GetOrderTypes( _
       ByVal nSymbolType As enuSymbolType, _
       ByRef anOrderTypes As IOrder.enuOrderType() _
       ) As Integer
    '
    '----------------------------------------------------------------------
    'tTRADE_RESTRICTION

    Sub GetOrderTypeSupport( _
        ByVal nSymbolType As enuSymbolType, _
        ByVal nOrderType As IOrder.enuOrderType, _
       ByRef anOrderActions As IOrder.enuOrderAction(), _
       ByRef asOrderRoutes As String(), _
       ByRef anOrderTIFs As IOrder.enuTimeInForce(), _
       ByRef bAllowTimeTrigger As Boolean)

    ''' <summary>
    ''' This returns the same data as GetOrderTypeSupport but selects the entry by index. It
    ''' does not return the order type itself, so call GetOrderType with the same index to learn
    ''' which one was read.
    ''' </summary>
    Sub GetOrderTypeSupportByIndex( _
        ByVal nSymbolType As enuSymbolType, _
        ByVal nIndex As Integer, _
        ByRef anOrderActions As IOrder.enuOrderAction(), _
        ByRef asOrderRoutes As String(), _
        ByRef anOrderTIFs As IOrder.enuTimeInForce(), _
        ByRef bAllowTimeTrigger As Boolean)

    ''' <summary>
    ''' This tells whether any support is registered for the symbol type at all.
    ''' </summary>
    Function SymbolTypeSupported(ByVal nSymbolType As enuSymbolType) As Boolean

    ''' <summary>
    ''' Gets the number of accounts to which the current user has access.
    ''' </summary>
    ''' <value>The number of accounts to which the current user has access.</value>
    ReadOnly Property NumSupportedAccounts() As Integer

    ''' <summary>
    ''' This is the count that bounds the indexes used by GetOrderType and
    ''' GetOrderTypeSupportByIndex.
    ''' </summary>
    ReadOnly Property [NumSupportedOrderTypes](ByVal nSymbolType As enuSymbolType) As Integer

    ''' <summary>
    ''' Gets and sets the ''default'' broker for the session.
    ''' </summary>
    ''' <remarks></remarks>
    Property Broker() As String

    ''' <summary>
    ''' Gets and sets the default route.
    ''' </summary>
    ''' <remarks></remarks>
    Property DefaultRoute() As String
    Property PaperBased() As Boolean

    'tORDER_LIMITS

    Property AllorNone() As Boolean
    Property MaxLeverage() As Single
        
End Interface
