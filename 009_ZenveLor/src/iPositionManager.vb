Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Groups IPosition entries under one account and symbol identity. Inside a manager, positions
''' are found by symbol and symbol type alone, so two positions differing only in country or
''' exchange cannot be told apart here. AddPosition throws when the symbol already exists. As
''' with IPosition, FromBinary must read back exactly what ToBinary writes, in the same order,
''' including the underlying positions. The value functions need an IOTUtility and an
''' IDataManager from the caller; the manager is not given these elsewhere in this contract.
''' </summary>
<Guid("6E1B31B7-3111-44EE-B91F-CE88BD33877D")> Public Interface IPositionManager
    Inherits IComparable

    ''' <summary>
    '''  Write the position to file.
    '''  Note that underlying positions must also be saved.
    ''' </summary>
    ''' <param name="oWriter">A BinaryWriter to format the position.</param>
    ''' <remarks></remarks>
    Sub ToBinary(ByVal oWriter As BinaryWriter)

    ''' <summary>
    '''  Read the position from file.
    '''  Note that underlying positions must also be saved.
    ''' </summary>
    ''' <param name="oReader">A BinaryReader containing a position.</param>
    ''' <remarks></remarks>
    Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

    ''' <summary>
    ''' Pass back a cloned copy of the object.
    ''' </summary>
    ''' <remarks></remarks>
    Function Clone() As IPositionManager

    ''' <summary>
    ''' Copy the public properties (non-ReadOnly) from an existing toredate objec
    ''' </summary>
    ''' <param name="oSource">An existing position manager object.</param>
    ''' <remarks></remarks>
    Sub CopyProperties(ByVal oSource As IPositionManager)

    ''' <summary>
    ''' Remove all positions.
    ''' </summary>
    ''' <remarks></remarks>
    Sub ClearPositions()

    ''' <summary>
    ''' Remove the specified position if present.
    ''' </summary>
    ''' <param name="oPosition">An object which implements the IPosition interface.</param>
    ''' <remarks></remarks>
    Sub RemovePosition(ByVal oPosition As IPosition)

    ''' <summary>
    ''' Returns true if the collection contains a position with a matching
    ''' sSymbol; false otherwise.
    ''' </summary>
    ''' <param name="sSymbol">The symbol.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    ''' <returns>True if a position contains that symbol/symbol type.</returns>
    ''' <remarks></remarks>
    Function ContainsPosition( _
                ByVal sSymbol As String, _
                ByVal nSymbolType As enuSymbolType _
                ) As Boolean

    ''' <summary>
    ''' Returns a collection of positions of the specified type.
    ''' </summary>
    ''' <param name="nSymbolType">The position type from which to create the collection.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PositionsByType( _
        ByVal nSymbolType As enuSymbolType) As List(Of IPosition)

    ''' <summary>
    ''' Add the specified POSITION.
    ''' </summary>
    ''' <param name="oPosition">The position object to add.</param>
    ''' <remarks>A check is done to ensure that a position with a matching sSymbol doesn't already exist.
    ''' An exception is thrown if a position with a matching sSymbol already exists.</remarks>
    Sub AddPosition(ByVal oPosition As IPosition)

    ''' <summary>
    ''' Returns the number of active positions.
    ''' </summary>
    ''' <returns>The number of active positions.</returns>
    ''' <remarks></remarks>
    Function NumActive() As Integer

    ''' <summary>
    ''' Returns the number of pending positions.
    ''' </summary>
    ''' <returns>The number of pending positions.</returns>
    ''' <remarks></remarks>
    Function NumPending() As Integer

    ''' <summary>
    ''' Returns the total current value of the underlying positions.
    ''' </summary>
    ''' <param name="oOTUtility">An OTUtility object.</param>
    ''' <param name="oDataManager">A DataManager object.</param>
    ''' <returns>The current value of all the positions.</returns>
    ''' <remarks></remarks>
    Function AllPositionsValue(ByVal oOTUtility As IOTUtility, ByVal oDataManager As IDataManager) As Double

    ''' <summary>
    ''' Returns the total current value of the underlying positions.
    ''' </summary>
    ''' <param name="oOTUtility">An OTUtility object.</param>
    ''' <param name="oDataManager">A DataManager object.</param>
    ''' <returns>The current value of all long positions.</returns>
    ''' <remarks></remarks>
    Function LongPositionsValue(ByVal oOTUtility As IOTUtility, ByVal oDataManager As IDataManager) As Double

    ''' <summary>
    ''' Returns the total current value of the underlying positions.
    ''' </summary>
    ''' <param name="oOTUtility">An OTUtility object.</param>
    ''' <param name="oDataManager">A DataManager object.</param>
    ''' <returns>The current value of all short positions.</returns>
    ''' <remarks></remarks>
    Function ShortPositionsValue(ByVal oOTUtility As IOTUtility, ByVal oDataManager As IDataManager) As Double

    ''' <summary>
    ''' Passes back the symbols found in the position collection.
    ''' </summary>
    ''' <param name="asSymbols">An array of symbols.</param>
    ''' <param name="anSymbolTypes">An array of symbol types.</param>
    ''' <returns>The number of symbol/symbol type pairs returned.</returns>
    ''' <remarks></remarks>
    Function GetSymbols( _
        ByRef asSymbols As String(), _
        ByRef anSymbolTypes As enuSymbolType() _
        ) As Integer

    ''' <summary>
    ''' This is the single-string key form that IPositionCollection and IPositionHistCollection
    ''' accept as sID.
    ''' </summary>
    Property ID() As String
    ''' <summary>
    ''' Gets/Sets the user object associated with this Position,
    ''' </summary>
    Property AccountName() As String

    ''' <summary>
    ''' Gets/Sets the symbol for the corresponding Position.
    ''' </summary>
    Property Symbol() As String

    ''' <summary>
    ''' Get/Set for the country of the symbol.
    ''' </summary>
    Property Country() As String

    ''' <summary>
    ''' Get/Set for the exchange for the symbol.
    ''' </summary>
    Property Exchange() As String

    ''' <summary>
    ''' Gets/Sets the symbol type for the corresponding Position.
    ''' </summary>
    Property SymbolType() As enuSymbolType

    ''' <summary>
    ''' This is a writable string; no lookup member in this interface is keyed on it.
    ''' </summary>
    Property Grouping() As String

    ''' <summary>
    ''' Returns the position at nIndex or the specified symbol type;
    ''' an empty position object is returned if none exists.
    ''' </summary>
    ''' <param name="sSymbol">The symbol.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    Property [Position](ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As IPosition

    ''' <summary>
    ''' Bulk access to Positions.
    ''' </summary>
    ReadOnly Property Positions() As List(Of IPosition)

    ''' <summary>
    ''' Returns a bulk access collection of the positions in a collection, holding short positions at the beginning.
    ''' </summary>
    ReadOnly Property PositionsShortFirst() As List(Of IPosition)

    ''' <summary>
    ''' Get the number of positions.
    ''' </summary>
    ReadOnly Property NumPositions() As Integer

    ''' <summary>
    ''' Get the number of positions of type nSymbolType.
    ''' </summary>
    ''' <param name="nSymbolType">The symbol type.</param>
    ReadOnly Property NumPositionsByType(ByVal nSymbolType As enuSymbolType) As Integer

End Interface
