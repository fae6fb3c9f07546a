' Declares a real-time data source. Initialize receives a host, user, password and timeout, and
' Terminate pairs with it. OpenSymbol returns an Integer symbol handle, and RequestData,
' RequestFields and CloseSymbol take that handle. Advise registers an IOTRealTimeClient with an
' event mask and returns an Integer cookie, which Unadvise later takes.
Imports System.Runtime.InteropServices

<Guid("4AFC6361-8A13-4E3B-A4BE-F4AC12DB292F")> _
Public Interface IOTRealTimeV2

    ReadOnly Property VendorName() As String
    ''' <summary>
    ''' Because Connected is the Default property, source(service) reads the connection state of one
    ''' enuService.
    ''' </summary>
    Default ReadOnly Property Connected(ByVal nService As enuService) As Boolean
    Sub Initialize(ByVal sHost As String, ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short)
    Sub Terminate()
    Function OpenSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bUsePrePostMarketData As Boolean) As Integer
    ''' <summary>
    ''' RequestData takes both a date range and a record count, with nCompression and
    ''' nDownloadCompression passed separately.
    ''' </summary>
    Function RequestData(ByVal lSymbolHandle As Integer, ByVal dStartDatetime As System.DateTime, ByVal dEndDateTime As System.DateTime, ByVal nNumRecs As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nDownloadCompression As Short, ByVal bDownloadPrePostMarketData As Boolean) As Boolean
    Property RequestFields(ByVal lSymbolHandle As Integer) As Integer
    Sub CloseSymbol(ByVal lSymbolHandle As Integer)
    Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String
    Function Advise(ByRef oRTClient As ZenveLor.IOTRealTimeClient, ByVal lAdvEventMask As Integer) As Integer
    Sub Unadvise(ByVal lCookie As Integer)
    ReadOnly Property EnableFastNotify() As Boolean

End Interface
