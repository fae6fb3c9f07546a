''' <summary>
''' Describes one market instrument. Initialize binds an instance to a symbol, country, exchange,
''' type and client. GetSymbol and GetConfirmSymbol return an INSSymbol for such a key, and
''' GetConfirmSymbol also exchanges a tSymbol ByRef and takes an add flag. Fixed read-only
''' properties cover identity, stock, futures and forex attributes. The typed Get and Set pairs
''' reach any named field, and FieldExists tests a name against a field type first. BeginUpdate and
''' EndUpdate are declared as a pair around changes.
''' </summary>
<System.Runtime.InteropServices.Guid("52EF126B-E0A3-4866-AE1B-BD32187710A9")> _
Public Interface INSSymbol
    Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sClient As String)

    Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sClient As String) As INSSymbol
    ''' <summary>
    ''' Dispose is a plain member here rather than an IDisposable implementation, so a Using block
    ''' will not call it and callers must invoke it themselves.
    ''' </summary>
    Sub Dispose()

    Sub BeginUpdate()
    Sub EndUpdate()

    'Read only properties for the object
    ReadOnly Property Symbol() As String
    ReadOnly Property DisplaySymbol() As String
    ReadOnly Property Name() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property MainExchange() As String
    ReadOnly Property ExchangeAll() As String
    ReadOnly Property EarningsDate() As Date
    ReadOnly Property ConsensusEstimate() As Single
    ReadOnly Property BrokerRoute() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ReadOnly Property TickSize() As Double
    ReadOnly Property Commodity() As String  'Name of the root symbol...e.g. S&P for Futures, Coke for the overall coke call options

    'Futures properties
    ReadOnly Property PriceFactor() As Double 'Also just price modifier for Stock
    ReadOnly Property LotSize() As Double
    ReadOnly Property Margin() As Double
    ReadOnly Property TypicalPrice() As Single 'Also just price for Stock
    ReadOnly Property FirstNoticeDate() As Date
    'Forex Properties
    ReadOnly Property Pip() As Double
    ReadOnly Property Spread() As Double
    ReadOnly Property Leverage() As Double
    ReadOnly Property GlobalCurrencyIndicator() As enuGlobalCurrencyIndicator 'CS/CF/CI
    ReadOnly Property CurrencyRate() As Double 'Used only by Global Currencies
    ReadOnly Property InFocusList() As Boolean  '(Calc option for Cash FX)

    ''' <summary>
    ''' The check takes the field type as well as the name, so one field name can be tested against
    ''' the specific typed accessor pair below that will read or write it.
    ''' </summary>
    Function FieldExists(ByVal sField As String, ByVal nType As enuFieldType) As Boolean
    Function GetString(ByVal sField As String) As String
    Sub SetString(ByVal sField As String, ByVal sValue As String)
    Function GetLong(ByVal sField As String) As Integer
    Sub SetLong(ByVal sField As String, ByVal lValue As Integer)
    Function GetDouble(ByVal sField As String) As Double
    Sub SetDouble(ByVal sField As String, ByVal dValue As Double)
    ''' <summary>
    ''' Date fields are the only ones whose getter and setter both take the extra bConfirm flag.
    ''' String, long, double and boolean fields are addressed by name alone.
    ''' </summary>
    Function GetDate(ByVal sField As String, ByVal bConfirm As Boolean) As Date
    Sub SetDate(ByVal sField As String, ByVal bConfirm As Boolean, ByVal dValue As Date)
    Function GetBoolean(ByVal sField As String) As Boolean
    Sub SetBoolean(ByVal sField As String, ByVal bValue As Boolean)

    Function SymbolExistsInFL(ByVal sSymbol As String, ByVal bAdd As Boolean) As Boolean

    'Additional helper functions
    Function GetConfirmSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByVal bAddd As Boolean, ByVal sClient As String) As INSSymbol

End Interface
