Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Positions are reached by two key forms: account plus symbol, country, exchange and symbol
''' type, or a single string ID. Entries are IPositionManager objects, while the SubPositions
''' members return IPosition objects. AddPosition throws on a duplicate key rather than
''' replacing the entry.
''' </summary>
<Guid("5E23B11C-4B5B-48E0-A350-CAB9B4906DF5")> Public Interface IPositionCollection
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
    ' Returns true if the collection contains a position with a matching
    ' sSymbol; false otherwise.
    '
    Function ContainsPosition( _
                ByVal sAccountName As String, _
                ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType _
                ) As Boolean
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
    ' Returns the number of active positions in the account
    '
    Function NumActive(ByVal sAccountName As String) As Integer
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Returns the number of pending positions in the account
    '
    Function NumPending(ByVal sAccountName As String) As Integer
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
    Property Position(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPositionManager
    ''' <summary>
    ''' This single-string key form matches ContainsPosition(sID), which is kept for V6
    ''' compatibility.
    ''' </summary>
    Property Position(ByVal sID As String) As IPositionManager
    '
    '----------------------------------------------------------------------

    ReadOnly Property Positions() As List(Of IPositionManager)
    ''' <summary>
    ''' This returns IPosition items, not the IPositionManager entries held in Positions.
    ''' </summary>
    ReadOnly Property SubPositions() As List(Of IPosition)
    ''' <summary>
    ''' This is the array form for VB6 callers, since generic List(Of T) types cannot be exposed
    ''' over COM.
    ''' </summary>
    ReadOnly Property SubPositionsVB6() As IPosition()
    ''' <summary>
    ''' This is the same as SubPositions but limited to one account.
    ''' </summary>
    ReadOnly Property SubPositionsByAccount(ByVal sAccountName As String) As List(Of IPosition)
    ''' <summary>
    ''' This is the array form of SubPositionsByAccount for VB6 callers.
    ''' </summary>
    ReadOnly Property SubPositionsByAccountVB6(ByVal sAccountName As String) As IPosition()
    ''' <summary>
    ''' This counts entries in Positions, that is managers, not sub-positions.
    ''' </summary>
    ReadOnly Property NumPositions() As Integer
    ''' <summary>
    ''' This is the per-account form of NumPositions.
    ''' </summary>
    ReadOnly Property NumPositionsByAccount(ByVal sAccountName As String) As Integer
End Interface

''' <summary>
''' Observer for position changes; each call passes the IPosition concerned. Active-position
''' events and position-history events are separate methods, so an implementer must handle both
''' sets. PositionUpdatedPL is separate from PositionUpdated, so a P&amp;L-only change can
''' arrive on its own call.
''' </summary>
<Guid("F3027955-ADB7-4FF7-9B2F-6D8368E6F305")> Public Interface IPositionEventsNotify
    '======================================================================
    ' An active POSITION was added.
    '
    Sub PositionAdded(ByVal oPosition As IPosition)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An active POSITION was deleted.
    '
    Sub PositionRemoved(ByVal oPosition As IPosition)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' An active POSITION was updated.
    '
    Sub PositionUpdated(ByVal oPosition As IPosition)
    '======================================================================
    ' An active POSITION's P&L was updated.
    '
    Sub PositionUpdatedPL(ByVal oPosition As IPosition)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' A POSITION was added to POSITION HISTORY.
    '
    Sub PositionHistoryAdded(ByVal oPosition As IPosition)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' A POSITION was removed from POSITION HISTORY.
    '
    Sub PositionHistoryRemoved(ByVal oPosition As IPosition)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' A POSITION in POSITION HISTORY was updated.
    '
    Sub PositionHistoryUpdated(ByVal oPosition As IPosition)
    '
    '----------------------------------------------------------------------

    ReadOnly Property Name() As String
End Interface

''' <summary>
''' Inherits IComparable, so positions can be sorted with Array.Sort or List.Sort in the order
''' CompareTo defines. ToBinary and FromBinary use BinaryWriter and BinaryReader, which carry no
''' field tags: FromBinary must read exactly the fields ToBinary writes, in the same order, or
''' every later field is misread.
''' </summary>
<Guid("324BF39D-4E5E-4C26-8389-8495BD6C14B3")> Public Interface IPosition
    Inherits IComparable

    ''=========================================================================
    ' Write the position and the transaction history to file. 
    '
    Sub ToBinary(ByVal oWriter As BinaryWriter)
    '
    '-------------------------------------------------------------------------

    ''=========================================================================
    ' Read the position and the transaction history from file.
    '
    Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
    '
    ''-------------------------------------------------------------------------


    ''=========================================================================
    ' Pass back a cloned copy of the object.
    '
    Function Clone() As IPosition
    '
    '------------------------------------------------------------------------- 

    ''=========================================================================
    ' Copy the public properties (non-ReadOnly) from an existing toredate objec
    '
    Sub CopyProperties(ByVal oPositionSource As IPosition)
    '
    '-------------------------------------------------------------------------

    ''=========================================================================
    ' Called to add a transaction to the position.
    '
    Sub AddTransaction( _
        ByVal sOrderNumber As String, _
        ByVal dTransDate As DateTime, _
        ByVal nOrderAction As IOrder.enuOrderAction, _
        ByVal nOrderType As IOrder.enuOrderType, _
        ByVal bMultiLeg As Boolean, _
        ByVal fQuantity As Single, _
        ByVal dPrice As Double, _
        ByVal dCommission As Double, _
        ByVal dFees As Double, _
        ByVal dAmount As Double)
    '
    ''----------------------------------------------------------------------------------

    ''==============================================================================
    ' Called to edit a transaction already assigned to the position.
    '
    Sub EditTransaction( _
        ByVal nTransNumber As Integer, _
        ByVal sOrderNumber As String, _
        ByVal dTransDate As DateTime, _
        ByVal nOrderAction As IOrder.enuOrderAction, _
        ByVal nOrderType As IOrder.enuOrderType, _
        ByVal fQuantity As Single, _
        ByVal dPrice As Double, _
        ByVal dCommission As Double, _
        ByVal dAmount As Double)
    '
    '----------------------------------------------------------------------------------

    ''==============================================================================
    ' Called to delete a transaction already assigned to the position.
    '
    Sub DeleteTransaction(ByVal nTransNumber As Integer)
    '
    '----------------------------------------------------------------------------------


    ''=====================================================================================================================================
    ' Represents a single Position transaction.
    '
    ' Since all transactional information is stored within the position, these are structured properties.
    ' Get and Set is handled internally.
    <Guid("163F9661-DFD8-44E2-AA8F-66EF6B8AD653")> Structure TypePositionTransaction
        ''' <summary>
        ''' This is marshalled as a COM BSTR, so unmanaged clients receive the usual automation
        ''' string form.
        ''' </summary>
        <MarshalAs(UnmanagedType.BStr)> Dim sOrderNumber As String
        Dim dTransDate As DateTime
        Dim nOrderAction As IOrder.enuOrderAction
        Dim nOrderType As IOrder.enuOrderType
        ''' <summary>
        ''' Single keeps about 7 significant digits. Whole quantities above 16,777,216 (2^24)
        ''' can no longer all be held exactly, and fractional lots lose precision well before
        ''' that.
        ''' </summary>
        Dim fQuantity As Single
        ''' <summary>
        ''' Price is a Double, unlike the Single quantity, so price times quantity mixes the two
        ''' precisions.
        ''' </summary>
        Dim dPrice As Double
        Dim dCommission As Double
        ''' <summary>
        ''' AddTransaction accepts fees; EditTransaction has no fees parameter.
        ''' </summary>
        Dim dFees As Double
        ''' <summary>
        ''' This is passed in separately from price and quantity; the structure itself computes
        ''' nothing.
        ''' </summary>
        Dim dAmount As Double
        ''' <summary>
        ''' This is set through AddTransaction; EditTransaction has no parameter for this field.
        ''' </summary>
        Dim bMultiLeg As Boolean
    End Structure
    '=====================================================================================

    ' Gets/Sets the user object associated with this Position,
    Property AccountName() As String
    '
    '---------------------------------------------------------------------------- 

    ' Get for the unique identifier (symbol, country, exchange, symboltype) for this corresponding Position.
    ' Get/Set for the symbol [Even in option values.]
    ' Get/Set for the country of the symbol.
    ' Get/Set for the exchange of the symbol.
    ' Get/Set for the symbol type of the symbol.
    Property Symbol() As String
    ''' <summary>
    ''' These are writable, yet together with Symbol they form the identity that the collections
    ''' key on. Set them before the position is added to a keyed collection.
    ''' </summary>
    Property Country() As String
    Property Exchange() As String
    Property SymbolType() As enuSymbolType
    '
    '---------------------------------------------------------------------------- 

    Property UnderlyerSymbol() As String
    ''' <summary>
    ''' These describe the underlying instrument in the same four-part form that
    ''' SubPositionsByUnderlyer and OrdersByUnderlyer search on.
    ''' </summary>
    Property UnderlyerCountry() As String
    Property UnderlyerExchange() As String
    Property UnderlyerSymbolType() As enuSymbolType

    '=====================================================================================
    ' the manager ID
    Property ManagerID() As String
    '
    '--------------------------------------------------------------------------------------


    '====================================================================================
    '
    Property OptionContract() As IOption
    '
    '------------------------------------------------------------------------------------

    ' Gets/Sets the price factor/price adjustment factor for this instrument.
    Property PriceFactor() As Double
    '
    '---------------------------------------------------------------------------- 

    ' Gets/Sets the margin limit set for this instrument.
    Property Margin() As Double
    '
    '----------------------------------------------------------------------------

    ' Gets/Sets the assigned ADVISOR ID.
    Property Advisor() As Integer
    '
    '----------------------------------------------------------------------------

    ' Gets/Sets the memo free fromat field for this instrument.
    Property Memo() As String
    '
    '----------------------------------------------------------------------------


    ' Gets/Sets the periodicity for this instrument (for intraday).
    Property Periodicity() As enuPeriodicity
    '
    '----------------------------------------------------------------------------

    ' Gets/Sets the Compression for this instrument (for intraday).
    Property Compression() As Short
    '
    '----------------------------------------------------------------------------

    ''' <summary>
    ''' Gets/Sets the entry date for this instrument.
    ''' </summary>
    Property EntryDate() As Date
    ''' <summary>
    ''' Gets/Sets the exit date for this instrument.
    ''' </summary>
    Property ExitDate() As Date
    ''' <summary>
    ''' Gets/Sets the entry price for this instrument.
    ''' </summary>
    Property EntryPrice() As Double
    ''' <summary>
    ''' Gets/Sets the exit price for this instrument.
    ''' </summary>
    Property ExitPrice() As Double
    ''' <summary>
    ''' Gets/Sets the bar on which the trade was entered.
    ''' </summary>
    Property BarEntryDate() As Date
    ''' <summary>
    '''  Gets/Sets the bar on which the trade was exited.
    ''' </summary>
    Property BarExitDate() As Date
    ''' <summary>
    ''' Gets/Sets the last analyzed price for the position in its natural currency.
    ''' </summary>
    Property LastPrice() As Double

    ''' <summary>
    ''' Gets/Sets the current position quantity (+ means long, - means short). NOTE: This assumes that
    ''' internal floating point calculations will be perfect, so this should never be in a floating
    ''' point format.
    ''' </summary>
    Property AggregateQuantity() As Single

    ''' <summary>
    ''' Gets/Sets the position quantity which can currently be closed.
    ''' NOTE: This assumes that internal floating point calculations will be perfect, so this should never
    ''' be in a floating point format.
    ''' </summary>
    Property CloseableQuantity() As Single
    ''' <summary>
    ''' Pending buy and sell amounts are kept apart, not netted into one signed figure the way
    ''' AggregateQuantity is.
    ''' </summary>
    Property PendingBuyQuantity() As Single
    ''' <summary>
    ''' Like the other quantities this is a Single, with the same 2^24 limit on exact whole
    ''' values.
    ''' </summary>
    Property PendingSellQuantity() As Single

    ''' <summary>
    ''' Gets/Sets the number of bars during which the position has been in this state (ACTIVE/INACTIVE)
    ''' </summary>
    Property BarsInTrade() As Integer

    ''' <summary>
    ''' Gets/Sets the position, unrealized P&L..
    ''' </summary>
    Property CurrentPL() As Double

    ''' <summary>
    ''' Gets/Sets the position, realized P&L from partial closeout.
    ''' tPosition.dCurrentPL represents the total unrealized P&L. When partial closeout's occur, that P&L
    ''' is passed and stored in the dRealizedPL field.
    ''' </summary>
    Property RealizedPL() As Double

    ''' <summary>
    ''' Gets/Sets the unrealized commission/fees.
    ''' </summary>
    Property CurrentCommission() As Double

    ''' <summary>
    ''' Get the number of ORDER transactions related to this position.
    ''' </summary>
    ReadOnly Property NumTransactions() As Integer
    '
    '---------------------------------------------------------------------------------

    ''' <summary>
    ''' Returns the TypePositionTransaction at nIndex.
    ''' </summary>
    ReadOnly Property [Transaction](ByVal nIndex As Integer) As TypePositionTransaction
    ''' <summary>
    ''' Transaction(nIndex) returns a copy of the structure, so writes to that copy never reach
    ''' the position. Changes go through EditTransaction or DeleteTransaction.
    ''' </summary>
    ReadOnly Property Transactions() As TypePositionTransaction()

End Interface
