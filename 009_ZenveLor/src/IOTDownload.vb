''' <summary>
''' GetHistory returns its count through a Short, so one call yields at most 32,767 records.
''' GetQuote takes nNumSymbols as a Short and uses parallel arrays indexed per symbol. abArrSuccess
''' reports success for each symbol separately from the overall Boolean result.
''' </summary>
<System.Runtime.InteropServices.Guid("F63FF28C-D7DF-47E0-9616-E03612CDB4E5")> _
Public Interface IOTDownload
	'Initializes the application (Username, password, timeout, etc)
	Sub Initialize(ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short, ByVal nReTries As Short, ByVal nLoginRetries As Short)

	'Connect.
	Function Connect() As Boolean

	'Disconnect.
	Sub Disconnect()

    'Download historical data.
    Function GetHistory(ByVal sOTSymbol As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Short, ByRef adArrDate() As Date, ByRef afArrOpen() As Single, ByRef afArrHigh() As Single, ByRef afArrLow() As Single, ByRef afArrClose() As Single, ByRef afArrVolume() As Single, ByRef afArrOpenInt() As Single) As Boolean

    'Get a quote.
    Function GetQuote(ByVal nNumSymbols As Short, ByRef asArrOTSymbol() As String, ByRef asArrOTExchange() As String, ByRef anArrOTSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abArrSuccess() As Boolean, ByRef afArrOpen() As Single, ByRef afArrHigh() As Single, ByRef afArrLow() As Single, ByRef afArrClose() As Single, ByRef afArrVolume() As Single, ByRef afArrOpenInt() As Single) As Boolean

    'ReadOnly Property - return connect state
    ReadOnly Property Connected() As Boolean
    'ReadOnly Property - return vendor name
    ReadOnly Property VendorName() As String

    'ReadOnly Property - Quotes set apart for day traders.
    ReadOnly Property QuotesSeperate() As Boolean

    'Get the vendor symbol for the iteration.
    Function VendorSymbol(ByVal sOTSymbol As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String

End Interface
