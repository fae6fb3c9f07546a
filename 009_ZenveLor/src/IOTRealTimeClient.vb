' Declares the callback sink of a real-time source, which receives logon, connect and disconnect
' outcomes, field updates, bar data, symbol errors, status and user messages, errors and server
' corrections. It is registered through IOTRealTimeV2.Advise, which receives it ByRef together
' with an event mask.
Imports System.Runtime.InteropServices

<Guid("DBB55C25-52A0-4C51-B462-4885E3C84089")> _
Public Interface IOTRealTimeClient

    Sub OnLogon(ByVal nErrCode As enuErrorCode)
    Sub OnDisconnect(ByVal nErrCode As enuErrorCode)
    Sub OnConnect()
    ''' <summary>
    ''' Field updates arrive as parallel arrays of enuField ids and Object values with an explicit
    ''' count nNumFields, plus a bCorrection flag.
    ''' </summary>
    Sub OnFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFields As Short, ByVal anArrFields() As enuField, ByVal aoArrvalues() As Object, ByVal bCorrection As Boolean)
    ''' <summary>
    ''' Bar data arrives as parallel arrays with an explicit nNumRecs count, with date-times as
    ''' Double rather than DateTime.
    ''' </summary>
    Sub OnDataChange(ByVal lSymbolHandle As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRecs As Integer, ByVal adArrDateTime() As Double, ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean)
    Sub OnSymbolError(ByVal lSymbolHandle As Integer, ByVal nErrCode As enuErrorCode)
    Sub OnStatusMessage(ByVal sMessage As String)
    Sub OnUserMessage(ByVal sMessage As String)
    Sub OnError(ByVal nErrCode As enuErrorCode, ByVal sErrDesc As String, ByVal sSource As String)
    Sub OnTimeSinceLastUpdate(ByVal lNumSeconds As Integer)
    Sub OnServerCorrection(ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

End Interface
