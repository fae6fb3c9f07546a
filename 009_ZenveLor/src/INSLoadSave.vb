''' <summary>
''' Declares a pluggable market-data store that loads and saves bar series. Each series is keyed by
''' symbol, country, exchange, symbol type, periodicity and compression. LoadData fills date, price,
''' volume and open-interest arrays ByRef and returns an Integer, and SaveData writes them back from
''' a record count. The remaining members cover lifecycle, installation checks, path validation,
''' symbol lists and switching to another format.
''' </summary>
<System.Runtime.InteropServices.Guid("DAE0EA25-87C5-4985-A02B-7C648C3FA4AF")> _
Public Interface INSLoadSave
    Sub Initialize()
    Sub Terminate()
    ReadOnly Property VendorName() As String
    ReadOnly Property [ReadOnly]() As Boolean
    ReadOnly Property DirectoryBased() As Boolean
    ''' <summary>
    ''' A Default property with parameters, so callers can read it as oStore(nSymbolType,
    ''' bFuzzyAnswer) without naming IsInstalled.
    ''' </summary>
    Default ReadOnly Property IsInstalled(ByVal nSymbolType As enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean
    Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String
    Function ValidPath(ByVal sPath As String) As Boolean
    ReadOnly Property FullPath(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
    ''' <summary>
    ''' Takes the same key and path as FullPath, plus a profile mode, lMaxNumRec and dMarketDate.
    ''' All seven series arrays, dLastUpdated and dStartDateRequested come back ByRef.
    ''' </summary>
    Function LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date, ByRef dStartDateRequested As Date) As Integer
    ''' <summary>
    ''' Takes dStartDateRequested ByVal, matching the value LoadData hands back ByRef. bAppend,
    ''' lNumRec and nBarsSaved come before the arrays.
    ''' </summary>
    Function SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsSaved As Integer, ByVal dStartDateRequested As Date) As Integer
    Sub DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bRefresh As Boolean)
    Sub DeleteAllData(ByVal nProfileMode As enuProfileMode)
    Sub GetCountries(ByRef lNumCountries As Short, ByRef asCountries() As String)
    Sub GetLists(ByVal nSymbolType As enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String)
    ''' <summary>
    ''' Returns one caption and one enuFieldType per field, and a two-dimensional Object array
    ''' avInfo, with the counts in lNumSymbols and nNumFields.
    ''' </summary>
    Sub GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object)
    Function GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean
    Sub Refresh(ByVal nSymbolType As enuSymbolType)
    ''' <summary>
    ''' Returns another INSLoadSave chosen by sFormatName, so callers can move to a different store
    ''' through the same interface.
    ''' </summary>
    Function GetOtherFormat(ByVal sFormatName As String) As INSLoadSave
End Interface
