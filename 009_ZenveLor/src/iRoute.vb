Imports System.Runtime.InteropServices

''' <summary>
''' Routes are keyed by name: every lookup, test and removal takes sRouteName. AddRoute takes
''' the name separately from the IRoute, so the key need not equal oRoute.Name unless the caller
''' keeps the two equal. Adding an existing key throws rather than replacing the entry.
''' </summary>
<Guid("0035A1CE-CCFE-4DEF-BDCD-F429BD8FB17A")> Public Interface IRouteCollection
    '  Current routes:
    '             "LIMITVT"
    '             "LIMITV2"
    '             "BLOCK"
    '             "SMART" 
    '             "MATCH"
    '             "XVAL"
    '             "HALO"

    '======================================================================
    ' Remove all routes from the collection.
    '
    Sub ClearRoutes()
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Remove the specified ROUTES.  
    '
    Sub RemoveRoute(ByVal sRouteName As String)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns true if the collection contains a route with a matching
    ' sRouteName; false otherwise.
    '
    Function ContainsRoute( _
          ByVal sRouteName As String _
                ) As Boolean
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Add the specified ROUTE.  A check is done to ensure that a route
    ' with a matching nRouteHandle doesn't already exist.
    '
    ' An exception is thrown if a route with a matching nRouteHandle
    ' already exists.
    '
    Sub AddRoute(ByVal sRouteName As String, _
                ByVal oRoute As IRoute)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Gets/Sets by hash key.
    '
    Property Route(ByVal sRouteName As String) As IRoute
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Gets the default route.
    '
    ReadOnly Property DefaultRoute() As IRoute
    '
    '----------------------------------------------------------------------

    ReadOnly Property Routes() As IRoute()
    ''' <summary>
    ''' Routes returns an array rather than a list, so both members can be used from VB6 callers
    ''' over COM.
    ''' </summary>
    ReadOnly Property NumRoutes() As Integer
End Interface

''' <summary>
''' Route-level permissions. IOrderSupport keeps its own per-symbol-type list of allowed routes
''' and time-in-force values, so an order may need to pass both the route's checks and the
''' symbol type's. Each Allow flag is independent and writable.
''' </summary>
<Guid("E2AA6ED9-71CF-4EB4-9F32-EBE2B16A98C6")> Public Interface IRoute

    ''=================================================================================
    ' Reports valid order types allowed for this symbol type for this route.
    '
    Function IsAllowableOrderType(ByVal nOrderType As IOrder.enuOrderType) As Boolean

    '=======================================================================================
    ' is a particular time in force type allowed
    '
    Function IsAllowableTIF(ByVal nTimeInForce As IOrder.enuTimeInForce) As Boolean

    '=================================================================================
    ' Gets/Sets whether DAY orders are allowed in this ROUTE.
    '
    Property AllowDay() As Boolean

    ''' <summary>
    ''' This is separate from AllowDay above; each flag must be set on its own.
    ''' </summary>
    Property AllowDayPlus() As Boolean
    '
    '----------------------------------------------------------------------

    '=================================================================================
    ' Gets/Sets whether GTC orders are allowed in this ROUTE.
    '
    Property AllowGTC() As Boolean
    '
    '----------------------------------------------------------------------

    '=================================================================================
    ' Gets/Sets whether IOC orders are allowed in this ROUTE.
    '
    Property AllowIOC() As Boolean
    '
    '----------------------------------------------------------------------

    '=================================================================================
    ' Gets/Sets whether Market orders are allowed in this ROUTE.
    '
    Property AllowMarket() As Boolean

    '=================================================================================
    ' Gets/Sets whether MOC orders are allowed in this ROUTE.
    '
    Property AllowMOC() As Boolean
    '
    '----------------------------------------------------------------------

    '=================================================================================
    ' Gets/Sets whether MOO orders are allowed in this ROUTE.
    '
    Property AllowMOO() As Boolean

    '=================================================================================
    ' Gets/Sets whether option orders are allowed in this ROUTE.
    '
    Property AllowOptions() As Boolean

    '=================================================================================
    ' Gets/Sets whether futures orders are allowed in this ROUTE.
    '
    Property AllowFutures() As Boolean

    '=================================================================================
    ' Gets/Sets whether preference based orders are allowed in this ROUTE.
    '
    Property AllowPref() As Boolean

    '=================================================================================
    ' Gets/Sets whether orders can be replaced in this ROUTE.
    '
    Property AllowReplace() As Boolean

    '=================================================================================
    ' Gets/Sets whether Stop orders are allowed in this ROUTE.
    '
    Property AllowStop() As Boolean

    '=================================================================================
    ' Gets/Sets whether Stop Limit orders are allowed in this ROUTE.
    '
    Property AllowStopLimit() As Boolean

    '=================================================================================
    ' Gets/Sets whether Time Triggered orders are allowed in this ROUTE.
    '
    Property AllowTimeTriggered() As Boolean

    '=================================================================================
    ' Gets/Sets whether Trailing Stop orders are allowed in this ROUTE.
    '
    Property AllowTrailingStop() As Boolean

    ''=================================================================================
    ' Notes whether this route is the default route.
    '
    Property DefaultRoute() As Boolean

    ''=================================================================================
    ' Gets/Sets the name of this ROUTE.
    '
    Property Name() As String
    '
    '----------------------------------------------------------------------
End Interface
