''' <summary>
''' Callback sink for broker session events, with one set for the trading connection and a Quotes
''' set for the quote connection; only OnDisconnect carries a bAutoReconnect flag.
''' </summary>
<System.Runtime.InteropServices.Guid("E39C0DE5-F73C-4163-9F8D-161E178677AF")> Public Interface IBrokerEventsNotify

  Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean)

  Sub OnConnect(ByVal sBroker As String)

  Sub OnDisconnect(ByVal sBroker As String, ByVal bAutoReconnect As Boolean)

  Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean)
  Sub QuotesOnConnect(ByVal sBroker As String)
  Sub QuotesOnDisconnect(ByVal sBroker As String)

  ReadOnly Property Name() As String
End Interface
