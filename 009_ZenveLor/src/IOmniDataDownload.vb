' Declares the contract for one data vendor connection. Initialize receives credentials plus
' time-out and retry counts as Short values, and Connect reports success. The download methods
' pass results back through ByRef parallel arrays, one per price field, or through ByRef scalars.
' The option chain comes back as an IList of IOptionContract, with call and put implied-volatility
' parameters in ByRef structures.
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' The Guid attribute pins the COM identity of the interface; changing it breaks COM clients built
''' against it.
''' </summary>
<System.Runtime.InteropServices.Guid("6B14ACFE-9D08-4779-A79C-BB3156E80E0C")> _
Public Interface IOmniDataDownload
    Sub Initialize(ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short, ByVal nReTries As Short, ByVal nLoginRetries As Short)
    Function Connect() As Boolean
    Sub Disconnect()
    ''' <summary>
    ''' nNumRecs is a ByRef Short, so the record count reported back can be at most 32767. The date
    ''' and price arrays are ByRef so the implementer can size them to match.
    ''' </summary>
    Function DownloaHistory(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Short, ByRef adArrDate() As Date, ByRef afArrOpen() As Single, ByRef afArrHigh() As Single, ByRef afArrLow() As Single, ByRef afArrClose() As Single, ByRef afArrVolume() As Single, ByRef afArrOpenInt() As Single) As Boolean

    ''' <summary>
    ''' nNumSymbols is a Short, so one call covers at most 32767 symbols. abArrSuccess carries a
    ''' result per symbol next to the overall Boolean.
    ''' </summary>
    Function DownloadQuotes(ByVal nNumSymbols As Short, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abArrSuccess() As Boolean, ByRef afArrOpen() As Single, ByRef afArrHigh() As Single, ByRef afArrLow() As Single, ByRef afArrClose() As Single, ByRef afArrVolume() As Single, ByRef afArrOpenInt() As Single, ByRef afBid() As Single, ByRef afAsk() As Single) As Boolean
    Function DownloadQuote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dQuoteDate As Date, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single, ByRef fVolume As Single, ByRef fOpenInt As Single, ByRef fBid As Single, ByRef fAsk As Single) As Boolean

    Function DownloadOptionableHistory(sSymbol As String, sCountry As String, sExchange As String, nType As enuSymbolType, dStartDate As Date, dEndDate As Date, ByRef nNumRecs As Integer, ByRef atHistory() As TypeOptionableHistoryRecord) As Boolean
    ''' <summary>
    ''' dMarketDate, dLastUpdated, both parameter structures, fUnderlyingPrice and fInterestRate are
    ''' all ByRef outputs returned alongside the contract list.
    ''' </summary>
    Function DownloadOptionChain(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef dMarketDate As Date, ByRef dLastUpdated As Date, ByRef tCallParams As TypeIVParamsDouble, ByRef tPutParams As TypeIVParamsDouble, ByRef fUnderlyingPrice As Single, ByRef fInterestRate As Single) As IList(Of IOptionContract)

    ''' <summary>
    ''' Maps sOTSymbol and sOTExchange, for a symbol type, to the vendor's symbol string.
    ''' </summary>
    Function VendorSymbol(ByVal sOTSymbol As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String

    ReadOnly Property Connected As Boolean
    ReadOnly Property VendorName As String
    ReadOnly Property QuotesSeperate As Boolean
    ReadOnly Property Busy As Boolean
End Interface
