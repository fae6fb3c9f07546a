Imports System.Runtime.InteropServices

'======================================================================================
'
<Guid("EA24BBB7-6AEB-4057-A781-82954FF914FD")> Public Interface IPositionHistCollection
    '======================================================================
    ' Remove all Positions from the collection.
    '
    Sub ClearPositions()
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Remove the specified POSITION.  
    '
    Sub RemovePosition(ByVal oPosition As IPositionManager)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' For V6 compatibility.
    '
    Function ContainsPosition(ByVal sID As String) As Boolean
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns a COLLECTION of positions matching the based on the 
    ' sAccountName parameter.  This call is used at times to create
    ' reports based on position type (long vs. short).
    '
    Function PositionsByAccount( _
        ByVal sAccountName As String) As List(Of IPositionManager)
    '
    '----------------------------------------------------------------------


    '======================================================================
    ' Add the specified POSITION.  A check is done to ensure that a position
    ' with a matching sSymbol doesn't already exist.
    '
    ' An exception is thrown if an position with a matching sSymbol already
    ' exists.
    '
    Sub AddPosition(ByVal oPosition As IPositionManager)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Passes back the symbols found in the position collection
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
    Property Position(ByVal sID As String) As IPositionManager
    '
    '----------------------------------------------------------------------

    ReadOnly Property Positions() As List(Of IPositionManager)
    ''' <summary>
    ''' These are list forms for .NET callers; the VB6 forms below return arrays because generic
    ''' lists cannot cross COM.
    ''' </summary>
    ReadOnly Property SubPositions() As List(Of IPosition)
    ''' <summary>
    ''' This is the array form of SubPositions.
    ''' </summary>
    ReadOnly Property SubPositionsVB6() As IPosition()
    ''' <summary>
    ''' This is limited to one account.
    ''' </summary>
    ReadOnly Property SubPositionsByAccount(ByVal sAccountName As String) As List(Of IPosition)
    ''' <summary>
    ''' This is the array form of SubPositionsByAccount.
    ''' </summary>
    ReadOnly Property SubPositionsByAccountVB6(ByVal sAccountName As String) As IPosition()
    ''' <summary>
    ''' This matches positions on the underlying instrument, given as account plus the four-part
    ''' underlyer key.
    ''' </summary>
    ReadOnly Property SubPositionsByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As List(Of IPosition)
    ''' <summary>
    ''' This overload adds dStartDate. It takes the same arguments as
    ''' IOrderCollection.ExecutedOrdersByUnderlyer, so position and order history can be
    ''' gathered over the same span.
    ''' </summary>
    ReadOnly Property SubPositionsByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date) As List(Of IPosition)

    ''' <summary>
    ''' This counts IPositionManager entries, not sub-positions.
    ''' </summary>
    ReadOnly Property NumPositions() As Integer
    ''' <summary>
    ''' This is the per-account form of NumPositions.
    ''' </summary>
    ReadOnly Property NumPositionsByAccount(ByVal sAccountName As String) As Integer
End Interface


''' <summary>
''' Index-based list of IPosition items, unlike the keyed IPositionHistCollection, which holds
''' IPositionManager entries. Items are reached by nIndex, and IndexOfPosition gives the index
''' that RemovePositionAt expects.
''' </summary>
<Guid("FA5CC374-5EE4-41A0-A7E3-0A8C6324AF78")> Public Interface IPositionHistoryList
    '======================================================================
    ' Remove all ORDER HISTORY objects from ORDER HISTORY.
    '
    Sub ClearPositions()


    '======================================================================
    ' Remove Add the specified POSITION HISTORY item to the ORDER HISTORY
    ' list.
    '
    Function AddPosition(ByVal oHistPosition As IPosition) As Integer

    '======================================================================
    ' Remove the specified POSITION HISTORY from the ORDER HISTORY list.
    '
    Sub RemovePosition(ByVal oHistPosition As IPosition)

    ''======================================================================
    ' Remove the specified POSITION HISTORY from the ORDER HISTORY list.
    '
    Sub RemovePositionAt(ByVal nIndex As Integer)

    ''======================================================================
    ' Gets the index of the specified ORDER HISTORY object in the ORDER
    ' HISTORY list.
    '
    Function IndexOfPosition(ByVal oHistPosition As IPosition) As Integer
    ''' <summary>
    ''' This returns an array rather than a list, so it can be passed to VB6 callers.
    ''' </summary>
    Function PositionsByAccount(ByVal sAccountName As String) As IPosition()
    ''' <summary>
    ''' This overload takes a closing date as an extra argument.
    ''' </summary>
    Function PositionsByAccount(ByVal sAccountName As String, ByVal dClosedDate As Date) As IPosition()

    ''======================================================================
    ' Bulk access to ORDER HISTORY items.
    '
    Property Position(ByVal nIndex As Integer) As IPosition
    ''' <summary>
    ''' This overload takes a closing date, like PositionsByAccount above.
    ''' </summary>
    ReadOnly Property Positions(ByVal dClosedDate As Date) As IPosition()
    ''' <summary>
    ''' This is bulk access to every item as an array.
    ''' </summary>
    ReadOnly Property Positions() As IPosition()
    ''' <summary>
    ''' Loops over Position(nIndex) should be bounded by this count.
    ''' </summary>
    ReadOnly Property NumPositions() As Integer
End Interface
