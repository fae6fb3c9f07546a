''' <summary>
''' Forms a thin late-bound layer over the SDK document object, in which each shared method forwards
''' one call or property read to the object passed in and returns its result unchanged. The object
''' keeps a current-ticker position, set by FindTicker or the master-list first/next calls, that
''' TickerSymbol, TickerDescription, TickerType and TickerLastDataDate read, so CLSAIQ positions it
''' first. Dates pass in and out as strings, and GetTickerPriceData fills its ByRef price arguments
''' and returns whether data was found.
''' </summary>
Friend Class CLSAIQWrapper

  Friend Shared Function MasterListGetFirstTicker(ByRef oAIQSDK As Object) As Boolean
    MasterListGetFirstTicker = oAIQSDK.MasterListGetFirstTicker()
  End Function

  Friend Shared Function MasterListGetNextTicker(ByRef oAIQSDK As Object) As Boolean
    MasterListGetNextTicker = oAIQSDK.MasterListGetNextTicker()
  End Function

  Friend Shared Function TickerDescription(ByRef oAIQSDK As Object) As String
    TickerDescription = oAIQSDK.TickerDescription
  End Function

  Friend Shared Function TickerSymbol(ByRef oAIQSDK As Object) As String
    TickerSymbol = oAIQSDK.TickerSymbol
  End Function

  Friend Shared Function TickerType(ByRef oAIQSDK As Object) As String
    TickerType = oAIQSDK.TickerType
  End Function

  Friend Shared Function FindTicker(ByRef sSymbol As String, ByRef oAIQSDK As Object) As Boolean
    FindTicker = oAIQSDK.FindTicker(sSymbol)
  End Function

  Friend Shared Function GetNextBusinessDate(ByRef sTradeDate As String, ByRef oAIQSDK As Object) As String
    GetNextBusinessDate = oAIQSDK.GetNextBusinessDate(sTradeDate)
  End Function

  Friend Shared Function TickerLastDataDate(ByRef oAIQSDK As Object) As String
    TickerLastDataDate = oAIQSDK.TickerLastDataDate
  End Function

  Friend Shared Sub InstallAIQ(ByRef oAIQSDK As Object)
    oAIQSDK.InstallAIQ()
  End Sub

  Friend Shared Function GetTickerPriceData(ByVal sSymbol As String, ByVal sTradeDate As String, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single, ByRef lVolume As Integer, ByRef lOpenInt As Integer, ByRef oAIQSDK As Object) As Boolean
    GetTickerPriceData = oAIQSDK.GetTickerPriceData(sSymbol, sTradeDate, fOpen, fHigh, fLow, fClose, lVolume, lOpenInt)
  End Function

End Class
