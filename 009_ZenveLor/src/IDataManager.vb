''' <summary>
''' Manages real-time data objects and bar data providers, with a symbol always identified by
''' symbol, country, exchange and enuSymbolType together. Listeners register for all data
''' (AddNotify, AddNotifyTicks) or per symbol (Notify, NotifyTicks), keeping bar and tick sinks
''' apart, and each registration has a matching Remove or UnNotify call. Data objects from
''' GetDataObject or ObtainDataObject pair with FreeDataObject, and plural forms exist for all
''' objects at once. GetRTFieldValue reads a field by symbol key, GetRTFieldValueEx from an existing
''' data object, both returning the time stamp through a ByRef Date.
''' </summary>
<System.Runtime.InteropServices.Guid("0C99D88D-C523-46D5-B9E4-24362B3485F2")> Public Interface IDataManager
  Inherits IDisposable

  Sub AddNotify(ByVal oDataNotify As IOTDataNotify)

  Sub AddNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks)

  Sub RemoveNotify(ByVal oDataNotify As IOTDataNotify)

  Sub RemoveNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks)

  Sub Notify( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal oDataNotify As IOTDataNotify)

  Sub NotifyTicks( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal oDataNotify As IOTDataNotifyTicks)

  Sub UnNotify( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal oDataNotify As IOTDataNotify)

  Sub UnNotifyTicks( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal oDataNotify As IOTDataNotifyTicks)

  Function GetDP( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal nPeriodicity As enuPeriodicity, _
    ByVal nCompression As Short) As CNSDPBase

  Function ContainsDataObject( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType) As Boolean

  Function GetDataObject( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType) As IOTRTData

  Sub FreeDataObject( _
    ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType)


  Function GetRTFieldValue(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double
  Function GetRTFieldValueEx(ByVal oRTData As IOTRTData, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double

  Sub GetLastBarInfo(ByVal oDP As CNSDPBase, ByVal bBroker As Boolean, ByRef nEndRec As Integer, ByRef dEndDate As Date, ByRef dLastClose As Double)

  Function ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean
  Sub ObtainDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
  Sub FreeDataObjects()
  Sub ObtainDataObjects()

End Interface
