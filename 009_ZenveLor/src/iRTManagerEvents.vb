' Declares the callbacks that a real-time data source raises to its listener. Connection-level
' events cover logon, connect, disconnect, symbol errors, and status and user messages. Data
' events deliver bar series, field updates and server corrections. Symbol-specific callbacks
' identify the symbol by an integer handle, except OnServerCorrection, which passes country,
' exchange, type, symbol, periodicity and compression in full.
Imports System.Runtime.InteropServices

<Guid("31B69830-274A-49EF-B78F-94D51D7887D5")> Public Interface IRTManagerEvents
    '======================================================================
    ' Interface method definitions - Socket Layer Events.
    '
    Sub OnLogon(ByVal nErrCode As enuErrorCode)
    Sub OnDisconnect(ByVal nErrCode As enuErrorCode)
    Sub OnConnect()
    Sub OnSymbolError(ByVal lSymbolHandle As Integer, ByVal nErrCode As enuErrorCode)
    Sub OnStatusMessage(ByVal sMessage As String)
    Sub OnUserMessage(ByVal sMessage As String)
    '
    '----------------------------------------------------------------------

    '======================================================================
    ' Interface method definitions - Communication 'Data Request/Response
    ' Events.
    '
    Sub OnError(ByVal nErrCode As enuErrorCode, _
                ByVal sErrDesc As String, _
                ByVal sSource As String)
    Sub OnTimeSinceLastUpdate(ByVal nNumSeconds As Integer)

    ''' <summary>
    ''' Bars arrive as parallel arrays indexed alike, so element i of each array describes one
    ''' record, and nNumRecs gives how many records the call carries.
    ''' </summary>
    Sub OnDataChange(ByVal lSymbolHandle As Integer, _
                        ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                        ByVal nNumRecs As Integer, ByVal adDateTime As Date(), _
                        ByVal afOpen As Single(), ByVal afHigh As Single(), _
                        ByVal afLow As Single(), ByVal afClose As Single(), _
                        ByVal afVolume As Single(), ByVal afOpenInt As Single(), _
                        ByVal bEndOfData As Boolean, _
                        ByVal bCorrection As Boolean)

    ''' <summary>
    ''' anFields and avValues pair up by index and nNumFields counts them; values are typed Object
    ''' because each field may carry a different type.
    ''' </summary>
    Sub OnFieldChange(ByVal lSymbolHandle As Integer, _
                        ByVal nNumFields As Short, _
                        ByVal anFields As enuField(), _
                        ByVal avValues As Object(), _
                        ByVal bCorrection As Boolean)
    ''' <summary>
    ''' Several field changes come batched as t_RTFieldChange records, counted by nNumFieldChanges.
    ''' </summary>
    Sub OnMultiFieldChange(ByVal lSymbolHandle As Integer, _
                        ByVal nNumFieldChanges As Integer, _
                        ByVal atFieldChanges() As t_RTFieldChange)
    Sub OnServerCorrection(ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

End Interface
