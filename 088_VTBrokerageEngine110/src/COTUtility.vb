' Exposes the IOTUtility service over a signal-watch object. Most members pass their arguments
' straight through to moSignalWatch. The private interface handlers relay order, position,
' order-notification, alert and fulcrum events to the matching notify sink given to the
' constructor, and the broker-event methods relay to moOTBrokerNotify. Beyond forwarding, the
' class keeps two SortedList caches keyed "symbol-country": one holds symbol objects and the other
' holds the last position sign written per symbol. Per broker/account trade-sending settings are
' delegated to a CEliteAccountManager. Many public members wrap their call in a filtered Try that
' logs native exception text, so a failure the filter accepts is logged and the member returns its
' default value. The constructor sets every field and must run first, and Dispose clears several
' of them.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex

Partial Public Class COTUtility
       Implements ZenveLor.IOTUtility

       ''' <summary>
       ''' Source for nearly every IOTUtility operation: charts, graphs, symbols, modes, profiles
       ''' and broker state are all read from or passed to this object.
       ''' </summary>
       Private moSignalWatch As ZenveLor.IOTSignalWatch

       ''' <summary>
       ''' Sinks for alert and fulcrum events, relayed one-to-one by the handlers in the
       ''' IAlertNotify and IFulcrumNotify regions.
       ''' </summary>
       Private moOTAlertNotify As ZenveLor.IAlertNotify
       Private moOTFulcrumNotify As ZenveLor.IFulcrumNotify

       ''' <summary>
       ''' Receives the order events relayed by the IOrderEventsNotify handlers, with the same order
       ''' object and, for submission errors, the same error text.
       ''' </summary>
       Private moOTOrderNotify As ZenveLor.IOrderEventsNotify

       ''' <summary>
       ''' Holds trade-sending settings per broker and account. It is read by
       ''' CheckSendTradesToElite, IsTradeViewAccount and GetSendTradesToElite, and written by
       ''' SetSendTradesToElite.
       ''' </summary>
       Private moEliteAccountSettings As CEliteAccountManager

       ''' <summary>
       ''' Receives the position events relayed by the IPositionEventsNotify handlers, with the same
       ''' position object.
       ''' </summary>
       Private moOTPositionNotify As ZenveLor.IPositionEventsNotify

       ''' <summary>
       ''' Receives the order-notification events relayed by the handlers in the OrderNotifications
       ''' region.
       ''' </summary>
       Private moOTOrderNotificationNotify As ZenveLor.IOrderNotificationEventsNotify

       ''' <summary>
       ''' Receives connect, disconnect and logon events for both the trading and quotes sides,
       ''' passed on by the public On* and Quotes* methods.
       ''' </summary>
       Private moOTBrokerNotify As ZenveLor.IBrokerEventsNotify
       Private moDataManager As ZenveLor.IDataManager

       ''' <summary>
       ''' Cache of symbol objects keyed "symbol-country" (for example "ABC-US").
       ''' IOTUtility_GetSymbolInfo fills it on the first successful lookup, so later lookups skip
       ''' moSignalWatch.GetSymbol.
       ''' </summary>
       Private mcolSymbolObjects As SortedList
       ''' <summary>
       ''' Last position sign value written per "symbol-country" key by SetFLPositionValue, which
       ''' uses it to skip repeat writes when the sign has not changed. ResetOpenPositions empties
       ''' it.
       ''' </summary>
       Private mcolPositionFLValues As SortedList

       ''' <summary>
       ''' Customer number supplied at construction and returned unchanged by CustNum.
       ''' </summary>
       Private mnCustNum As Int32

       ''' <summary>
       ''' Value-type record of one account's trade-sending settings, passed whole to and from
       ''' CEliteAccountManager.SendTrades. Because it is a structure, each assignment copies all
       ''' four fields.
       ''' </summary>
       Public Structure EliteAccount
           Dim sEliteAccount As String
           Dim nAccountID As Int32
           Dim bSendTrades As Boolean
           Dim bTradeView As Boolean
       End Structure

       ''' <summary>
       ''' Takes every collaborator up front. Being Friend, it can only be called from within the
       ''' same assembly. Later members dereference these objects without checking, so each one must
       ''' be a live object.
       ''' </summary>
       Friend Sub New(ByVal oSignalWatch As ZenveLor.IOTSignalWatch, ByVal oOTAlertNotify As ZenveLor.IAlertNotify, _
                      ByVal oOTFulcrumNotify As ZenveLor.IFulcrumNotify, ByVal oOTOrderNotify As ZenveLor.IOrderEventsNotify, _
                       ByVal oOTPositionNotify As ZenveLor.IPositionEventsNotify, ByVal oOTOrderNotificationNotify As ZenveLor.IOrderNotificationEventsNotify, _
                      ByVal oOTBrokerNotify As ZenveLor.IBrokerEventsNotify, ByVal oDataManager As ZenveLor.IDataManager, _
                      ByVal nCustNum As Int32)

           moSignalWatch = oSignalWatch

           moOTAlertNotify = oOTAlertNotify
           moOTFulcrumNotify = oOTFulcrumNotify
           moOTOrderNotify = oOTOrderNotify
           moOTPositionNotify = oOTPositionNotify
           moOTOrderNotificationNotify = oOTOrderNotificationNotify
           moOTBrokerNotify = oOTBrokerNotify
           moDataManager = oDataManager

           mnCustNum = nCustNum

           ' Both caches start with room for 32 entries and grow as needed. SortedList.Add rejects
           ' a duplicate key, which is why callers test Contains before adding.
           mcolSymbolObjects = New SortedList(32)
           mcolPositionFLValues = New SortedList(32)
           ' Each utility builds its own settings manager instead of receiving one.
           moEliteAccountSettings = New CEliteAccountManager()

       End Sub

       ''' <summary>
       ''' Sets the held references to Nothing. After this runs, only RelayEliteConnection tests
       ''' moSignalWatch for Nothing and only ResetOpenPositions tests its cache, so treat the
       ''' object as finished.
       ''' </summary>
       Public Sub Dispose() Implements IDisposable.Dispose
           Dim sError As String = String.Empty

           Try

               moSignalWatch = Nothing

               moOTAlertNotify = Nothing
               moOTOrderNotify = Nothing
               moOTOrderNotificationNotify = Nothing

               mcolSymbolObjects = Nothing
               mcolPositionFLValues = Nothing
               moDataManager = Nothing
               moEliteAccountSettings = Nothing

               ' Tells the runtime not to run a finalizer for this object.
               GC.SuppressFinalize(Me)

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               ' The When filter runs before the stack unwinds and receives the native exception
               ' pointers. It may leave native text in sError, and only when it returns True is
               ' the exception caught and logged, with the stack trace followed by that text.
               ' Otherwise the exception propagates to the caller. Every wrapped member in this
               ' class uses the same pattern.
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Broker connection events arriving here are passed unchanged to moOTBrokerNotify. The five
       ''' methods below follow the same wrap-and-relay pattern for disconnect, logon, and the
       ''' quotes-side connect, logon and disconnect.
       ''' </summary>
       Public Sub OnConnect(ByVal sBroker As String) Implements ZenveLor.IOTUtility.OnConnect
           Dim sError As String = String.Empty

           Try

               moOTBrokerNotify.OnConnect(sBroker)
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' bAutoReconnect is relayed as received and is not acted on here.
       ''' </summary>
       Public Sub OnDisconnect(ByVal sBroker As String, ByVal bAutoReconnect As Boolean) Implements ZenveLor.IOTUtility.OnDisconnect
           Dim sError As String = String.Empty

           Try

               moOTBrokerNotify.OnDisconnect(sBroker, bAutoReconnect)
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' bSucceeded is passed through, so the sink sees failed logons as well as successful ones.
       ''' </summary>
       Public Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements ZenveLor.IOTUtility.OnLogon
           Dim sError As String = String.Empty

           Try

               moOTBrokerNotify.OnLogon(sBroker, bSucceeded)
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Quotes-side counterpart of OnLogon, relayed to the same sink.
       ''' </summary>
       Public Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements ZenveLor.IOTUtility.QuotesOnLogon
           Dim sError As String = String.Empty

           Try

               moOTBrokerNotify.QuotesOnLogon(sBroker, bSucceeded)
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Quotes-side counterpart of OnConnect.
       ''' </summary>
       Public Sub QuotesOnConnect(ByVal sBroker As String) Implements ZenveLor.IOTUtility.QuotesOnConnect
           Dim sError As String = String.Empty

           Try

               moOTBrokerNotify.QuotesOnConnect(sBroker)
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       Public Sub QuotesOnDisconnect(ByVal sBroker As String) Implements ZenveLor.IOTUtility.QuotesOnDisconnect
           Dim sError As String = String.Empty

           Try

               moOTBrokerNotify.QuotesOnDisconnect(sBroker)
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Every notify interface on this class reports the same fixed name, "COTUtility". Assigning
       ''' to the property name instead of using Return gives the same result.
       ''' </summary>
       Private ReadOnly Property IBrokerEventsNotify_Name() As String Implements ZenveLor.IBrokerEventsNotify.Name
           Get
               IBrokerEventsNotify_Name = "COTUtility"
           End Get
       End Property


#Region " IOrderEventsNotify Implementation "

       Private ReadOnly Property IOrderEventsNotify_Name() As String Implements ZenveLor.IOrderEventsNotify.Name
           Get
               IOrderEventsNotify_Name = "COTUtility"
           End Get
       End Property

       ''' <summary>
       ''' Each order handler in this region has no Try, so an exception thrown by the sink
       ''' propagates back to whoever raised the event.
       ''' </summary>
       Private Sub IOrderEventsNotify_OrderAcknowledged(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderAcknowledged
           moOTOrderNotify.OrderAcknowledged(oOrder)
       End Sub

       Private Sub IOrderEventsNotify_OrderExecuting(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderExecuting

       End Sub

       Private Sub IOrderEventsNotify_OrderExecuted(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderExecuted
           moOTOrderNotify.OrderExecuted(oOrder)
       End Sub

       Private Sub IOrderEventsNotify_OrderReplacePlaced(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderReplacePlaced
           moOTOrderNotify.OrderReplacePlaced(oOrder)
       End Sub

       Private Sub IOrderEventsNotify_OrderReplaceRejected(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderReplaceRejected
           moOTOrderNotify.OrderReplaceRejected(oOrder)
       End Sub

       Private Sub IOrderEventsNotify_OrderRemoved(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderRemoved
           moOTOrderNotify.OrderRemoved(oOrder)
       End Sub

       Private Sub IOrderEventsNotify_OrderSubmitted(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderSubmitted
           moOTOrderNotify.OrderSubmitted(oOrder)
       End Sub

       ''' <summary>
       ''' The error text travels with the order unchanged.
       ''' </summary>
       Private Sub IOrderEventsNotify_OrderSubmissionError(ByVal oOrder As ZenveLor.IOrder, ByVal sError As String) Implements ZenveLor.IOrderEventsNotify.OrderSubmissionError
           moOTOrderNotify.OrderSubmissionError(oOrder, sError)

       End Sub

       Private Sub IOrderEventsNotify_OrderHistoryAdded(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderHistoryAdded
           moOTOrderNotify.OrderHistoryAdded(oOrder)
       End Sub

       Private Sub IOrderEventsNotify_OrderHistoryRemoved(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderHistoryRemoved
           moOTOrderNotify.OrderHistoryRemoved(oOrder)
       End Sub


#End Region

#Region " IPositionEventsNotify Implementation "

       ''' <summary>
       ''' Position handlers relay the same position object to moOTPositionNotify. Like the order
       ''' handlers they have no Try, so sink exceptions reach the event source.
       ''' </summary>
       Private Sub IPositionEventsNotify_PositionAdded(ByVal poPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionAdded
           moOTPositionNotify.PositionAdded(poPosition)
       End Sub

       Private Sub IPositionEventsNotify_PositionRemoved(ByVal poPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionRemoved
           moOTPositionNotify.PositionRemoved(poPosition)
       End Sub

       Private Sub IPositionEventsNotify_PositionUpdated(ByVal poPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionUpdated
           moOTPositionNotify.PositionUpdated(poPosition)
       End Sub

       ''' <summary>
       ''' Relayed as its own event rather than folded into PositionUpdated.
       ''' </summary>
       Private Sub IPositionEventsNotify_PositionUpdatedPL(ByVal poPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionUpdatedPL
           moOTPositionNotify.PositionUpdatedPL(poPosition)
       End Sub

       Private Sub IPositionEventsNotify_PositionHistoryAdded(ByVal poPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionHistoryAdded
           moOTPositionNotify.PositionHistoryAdded(poPosition)
       End Sub

       Private Sub IPositionEventsNotify_PositionHistoryRemoved(ByVal poPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionHistoryRemoved
           moOTPositionNotify.PositionHistoryRemoved(poPosition)
       End Sub

       Private Sub IPositionEventsNotify_PositionHistoryUpdated(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionHistoryUpdated
           moOTPositionNotify.PositionHistoryUpdated(oPosition)
       End Sub

       Private ReadOnly Property IPositionEventsNotify_Name() As String Implements ZenveLor.IPositionEventsNotify.Name
           Get
               IPositionEventsNotify_Name = "COTUtility"
           End Get
       End Property

#End Region

#Region " OrderNotifications Notification Implementation "

       ''' <summary>
       ''' Uses Return where the older handlers assign the property name; both produce "COTUtility".
       ''' </summary>
       Private ReadOnly Property IOrderNotificationEventsNotify_Name() As String Implements ZenveLor.IOrderNotificationEventsNotify.Name
           Get
               Return "COTUtility"
           End Get
       End Property

       ''' <summary>
       ''' Order-notification handlers relay the order to moOTOrderNotificationNotify under the same
       ''' event name on both sides.
       ''' </summary>
       Private Sub IOrderNotificationEventsNotify_OrderNotificationSubmitted(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderNotificationEventsNotify.OrderNotificationSubmitted
           moOTOrderNotificationNotify.OrderNotificationSubmitted(oOrder)
       End Sub

       Private Sub IOrderNotificationEventsNotify_OrderNotificationAcknowledged(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderNotificationEventsNotify.OrderNotificationAcknowledged
           moOTOrderNotificationNotify.OrderNotificationAcknowledged(oOrder)
       End Sub

       Private Sub IOrderNotificationEventsNotify_OrderNotificationRemoved(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderNotificationEventsNotify.OrderNotificationRemoved
           moOTOrderNotificationNotify.OrderNotificationRemoved(oOrder)
       End Sub

       Private Sub IOrderNotificationEventsNotify_OrderNotificationHistoryAdded(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderNotificationEventsNotify.OrderNotificationHistoryAdded
           moOTOrderNotificationNotify.OrderNotificationHistoryAdded(oOrder)
       End Sub

       Private Sub IOrderNotificationEventsNotify_OrderNotificationHistoryDeleted(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderNotificationEventsNotify.OrderNotificationHistoryDeleted
           moOTOrderNotificationNotify.OrderNotificationHistoryDeleted(oOrder)
       End Sub

#End Region

#Region " IAlertNotify Implementation "

       ''' <summary>
       ''' Alerts are passed to moOTAlertNotify one-to-one.
       ''' </summary>
       Private Sub IAlertNotify_AlertFired(ByVal oAlert As ZenveLor.IAlert) Implements ZenveLor.IAlertNotify.AlertFired
           moOTAlertNotify.AlertFired(oAlert)
       End Sub

       Private ReadOnly Property IAlertNotify_Name() As String Implements ZenveLor.IAlertNotify.Name
           Get
               Return "COTUtility"
           End Get
       End Property

#End Region

#Region " IFulcrumNotify Implementation "

       ''' <summary>
       ''' Fulcrum events are passed to moOTFulcrumNotify one-to-one.
       ''' </summary>
       Private Sub IFulcrumNotify_FulcrumFired(ByVal oFulcrum As ZenveLor.IFulcrum) Implements ZenveLor.IFulcrumNotify.FulcrumFired
           moOTFulcrumNotify.FulcrumFired(oFulcrum)
       End Sub

       Private ReadOnly Property IFulcrumNotify_Name() As String Implements ZenveLor.IFulcrumNotify.Name
           Get
               Return "COTUtility"
           End Get
       End Property

#End Region

       ''' <summary>
       ''' Answers from the settings manager alone. If the filter catches an exception, bResults
       ''' keeps its default False, so a lookup failure reads as "do not send".
       ''' </summary>
       Public Function CheckSendTradesToElite(ByVal sBroker As String, ByVal sAccountName As String) As Boolean
           Dim sError As String = String.Empty
           Dim bResults As Boolean
           Try
               bResults = moEliteAccountSettings.CheckSendTrades(sBroker, sAccountName)

           Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace + vbCrLf + vbCrLf + _
                   "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
           Return bResults
       End Function

       ''' <summary>
       ''' Same shape as CheckSendTradesToElite: a caught failure yields False.
       ''' </summary>
       Public Function IsTradeViewAccount(ByVal sBroker As String, ByVal sAccountName As String) As Boolean
           Dim sError As String = String.Empty
           Dim bResults As Boolean
           Try
               bResults = moEliteAccountSettings.IsTradeViewAccount(sBroker, sAccountName)

           Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace + vbCrLf + vbCrLf + _
                   "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
           Return bResults
       End Function

       ''' <summary>
       ''' Reads the stored EliteAccount record for the broker/account pair, copies three fields
       ''' into the ByRef outputs and returns the fourth, bSendTrades. For example, a stored record
       ''' {"X1", 7, True, False} gives sEliteAccount "X1", nEliteAccountID 7, bTradeView False and
       ''' a result of True. If the filter catches an exception, the function ends without Return
       ''' and yields False, and any output not yet assigned keeps the caller's value.
       ''' </summary>
       Public Function GetSendTradesToElite(ByVal sBroker As String, ByVal sAccountName As String, ByRef sEliteAccount As String, ByRef nEliteAccountID As Integer, ByRef bTradeView As Boolean) As Boolean Implements ZenveLor.IOTUtility.GetSendTradesToElite

           Dim sError As String = String.Empty

           Try
               ' Starting from Nothing gives a zeroed record, which the indexed SendTrades read
               ' then replaces whole.
               Dim sSendKey As EliteAccount = Nothing

               sSendKey = moEliteAccountSettings.SendTrades(sBroker, sAccountName)

               sEliteAccount = sSendKey.sEliteAccount
               nEliteAccountID = sSendKey.nAccountID
               bTradeView = sSendKey.bTradeView

               Return sSendKey.bSendTrades

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                   "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try

       End Function

       ''' <summary>
       ''' Builds a complete record and hands it to the manager in one indexed-property assignment
       ''' keyed by broker and account. GetSendTradesToElite reads back through the same key pair.
       ''' </summary>
       Public Sub SetSendTradesToElite(ByVal sBroker As String, ByVal sAccountName As String, ByVal sEliteAccount As String, ByVal nEliteAccountID As Integer, ByVal bSend As Boolean, ByVal bTradeView As Boolean) Implements ZenveLor.IOTUtility.SetSendTradesToElite
           Dim sError As String = String.Empty

           Try
               Dim sSendKey As EliteAccount = Nothing

               sSendKey.bSendTrades = bSend
               sSendKey.sEliteAccount = sEliteAccount
               sSendKey.nAccountID = nEliteAccountID
               sSendKey.bTradeView = bTradeView

               ' The SendTrades setter takes the key pair as indexer arguments and the record as
               ' the assigned value.
               moEliteAccountSettings.SendTrades(sBroker, sAccountName) = sSendKey

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                   "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Both factory methods ask moSignalWatch for a plottable by ProgID and cast it with CType.
       ''' An object of the wrong base type raises InvalidCastException, and there is no Try here to
       ''' catch it.
       ''' </summary>
       Private Function IOTUtility_CreateStop(ByVal sProgID As String) As ZenveLor.CStopBase Implements ZenveLor.IOTUtility.CreateStop
           Return CType(moSignalWatch.CreatePlottable(sProgID), ZenveLor.CStopBase)
       End Function

       Private Function IOTUtility_CreateIndicator(ByVal sProgID As String) As ZenveLor.CIndicatorBase Implements ZenveLor.IOTUtility.CreateIndicator
           Return CType(moSignalWatch.CreatePlottable(sProgID), ZenveLor.CIndicatorBase)
       End Function

       ''' <summary>
       ''' Builds a name-to-type map for the requested SDK collection. Only enuStops is handled. Any
       ''' other value leaves nCount at 0, so the loop runs as 0 To -1, does nothing, and an empty
       ''' list is returned.
       ''' </summary>
       Private Function IOTUtility_GetSDKCollection(ByVal nType As ZenveLor.IOTUtility.enuSDKCollectionType) As SortedList Implements ZenveLor.IOTUtility.GetSDKCollection
           Dim sNames() As String, sTypes() As String, nCount As Int32, i As Int32
           Dim colItem As New SortedList

           Select Case nType
               Case ZenveLor.IOTUtility.enuSDKCollectionType.enuStops
                   ' The returned count bounds the loop below, which reads sNames(i) and sTypes(i)
                   ' as a pair.
                   nCount = moSignalWatch.GetAllStops(sNames, sTypes)
           End Select

           With colItem
               ' For example, a count of 3 adds entries for indexes 0, 1 and 2. SortedList.Add
               ' throws on a duplicate name, and with no Try here, two stops with the same name
               ' would reach the caller as an exception.
               For i = 0 To nCount - 1
                   .Add(sNames(i), sTypes(i))
               Next
           End With

           Return colItem
       End Function

       ''' <summary>
       ''' Casts the signal watch's indicator library to the SDK base type, with the same cast rule
       ''' as the factory methods.
       ''' </summary>
       Private Function IOTUtility_IndicatorLib() As ZenveLor.CIndicatorLibBase Implements ZenveLor.IOTUtility.IndicatorLib
           Return CType(moSignalWatch.IndicatorLib(), ZenveLor.CIndicatorLibBase)
       End Function

       ''' <summary>
       ''' Redraws one chart identified by symbol, country, exchange and symbol type; RefreshCharts
       ''' below redraws all charts.
       ''' </summary>
       Public Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, _
                               ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Implements ZenveLor.IOTUtility.RefreshChart
           Dim sError As String = String.Empty

           Try

               moSignalWatch.RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try

       End Sub

       Public Sub RefreshCharts() Implements ZenveLor.IOTUtility.RefreshCharts
           Dim sError As String = String.Empty

           Try

               moSignalWatch.RefreshCharts()

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try

       End Sub

       ''' <summary>
       ''' Hands out a real-time data reference tied to oDataNotify. The matching release is
       ''' IOTUtility_FreeDataReference, which takes the same data and notify objects.
       ''' </summary>
       Private Function IOTUtility_GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, _
                                     ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oDataNotify As ZenveLor.IOTDataNotify) As ZenveLor.IOTRTData Implements ZenveLor.IOTUtility.GetDataReference
           Return moSignalWatch.GetDataReference(sSymbol, sCountry, sExchange, nSymbolType, oDataNotify)
       End Function

       Private Sub IOTUtility_FreeDataReference(ByVal oData As ZenveLor.IOTRTData, ByVal oDataNotify As ZenveLor.IOTDataNotify) Implements ZenveLor.IOTUtility.FreeDataReference
           moSignalWatch.FreeDataReference(oData, oDataNotify)
       End Sub

       ''' <summary>
       ''' sHandle is ByRef so the signal watch can return a handle string; the unsubscribe method
       ''' below takes a handle string.
       ''' </summary>
       Private Sub IOTUtility_SubscribeAnalyzeNotification(ByVal oNotify As ZenveLor.INSAnalyzeNotify, ByRef sHandle As String) Implements ZenveLor.IOTUtility.SubscribeAnalyzeNotification
           moSignalWatch.SubscribeAnalyzeNotification(oNotify, sHandle)
       End Sub

       Private Sub IOTUtility_UnSubscribeAnalyzeNotification(ByVal sHandle As String) Implements ZenveLor.IOTUtility.UnSubscribeAnalyzeNotification
           moSignalWatch.UnSubscribeAnalyzeNotification(sHandle)
       End Sub

       ''' <summary>
       ''' Looks the symbol up in mcolSymbolObjects first. On a miss it asks moSignalWatch and
       ''' caches only a non-Nothing result. Returns True when oSymbol ends up set. Failed lookups
       ''' are not cached, so a missing symbol is requested again on each call.
       ''' </summary>
       Private Function IOTUtility_GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByRef oSymbol As ZenveLor.INSSymbol) As Boolean Implements ZenveLor.IOTUtility.GetSymbolInfo
           ' The key uses symbol and country only; for example, "ABC" and "US" give "ABC-US".
           Dim sKey As String = sSymbol + "-" + sCountry

           If mcolSymbolObjects.Contains(sKey) Then
               oSymbol = DirectCast(mcolSymbolObjects(sKey), ZenveLor.INSSymbol)
           Else
               oSymbol = moSignalWatch.GetSymbol(sSymbol, sCountry)

               If Not oSymbol Is Nothing Then
                   oSymbol.Dispose()
                   mcolSymbolObjects.Add(sKey, oSymbol)
               End If

           End If

           ' oSymbol is ByRef, so the caller receives the cached or fetched object along with this
           ' flag.
           Return Not oSymbol Is Nothing
       End Function

       ''' <summary>
       ''' Graph add, change and delete each pass the same seven arguments straight to moSignalWatch
       ''' and return its Boolean unchanged.
       ''' </summary>
       Private Function IOTUtility_AddGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                         ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                          ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                                          ByVal oGraph As ZenveLor.IOTGraph) As Boolean Implements ZenveLor.IOTUtility.AddGraph
           Return moSignalWatch.AddGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)
       End Function

       Private Function IOTUtility_ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                        ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                           ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oGraph As ZenveLor.IOTGraph) As Boolean Implements ZenveLor.IOTUtility.ChangeGraph
           Return moSignalWatch.ChangeGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)
       End Function

       Private Function IOTUtility_DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                            ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                               ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                                               ByVal oGraph As ZenveLor.IOTGraph) As Boolean Implements ZenveLor.IOTUtility.DeleteGraph
           Return moSignalWatch.DeleteGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)
       End Function

       ''' <summary>
       ''' Unlike the three methods above, this takes a graph type and tag instead of a graph
       ''' object, and returns the graph the signal watch gives back.
       ''' </summary>
       Private Function IOTUtility_GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                            ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                            ByVal nCompression As Short, ByVal nGraphType As enuGraphType, _
                                            ByVal nTag As Integer) As ZenveLor.IOTGraph Implements ZenveLor.IOTUtility.GetGraph
           Return moSignalWatch.GetGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, nGraphType, nTag)
       End Function

       ''' <summary>
       ''' Unlike its neighbours this call is wrapped. On a caught exception it falls off the end
       ''' and returns False.
       ''' </summary>
       Public Function SelectGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                   ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                   ByVal nCompression As Short, ByVal oGraph As ZenveLor.IOTGraph) As Boolean Implements ZenveLor.IOTUtility.SelectGraph

           Dim sError As String = String.Empty

           Try
               Return moSignalWatch.SelectGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Function

       ''' <summary>
       ''' Resolves a market date for the trade period object, with no local logic.
       ''' </summary>
       Private Function IOTUtility_GetMarketDate(ByVal oTP As ZenveLor.INSTradePeriodPC) As Date Implements ZenveLor.IOTUtility.GetMarketDate
           Return moSignalWatch.GetMarketDate(oTP)
       End Function

       ''' <summary>
       ''' Copies the signal watch's current periodicity and compression into the ByRef arguments.
       ''' On a caught exception, whichever value had not yet been set keeps the caller's value.
       ''' </summary>
       Public Sub GetCurrentPC(ByRef nPeriodicity As ZenveLor.enuPeriodicity, ByRef nCompression As Short) Implements ZenveLor.IOTUtility.GetCurrentPC
           Dim sError As String = String.Empty

           Try

               nPeriodicity = moSignalWatch.Periodicity
               nCompression = moSignalWatch.Compression

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Fills nine ByRef outputs in one call: long-side and short-side sets of symbols, signals,
       ''' pattern directions and strategy names, plus bUseSecondList.
       ''' </summary>
       Private Sub IOTUtility_GetCurrentSignalsAndPatterns(ByRef atSymbolsLong() As ZenveLor.tSymbol, ByRef anSignalsLong() As ZenveLor.enuSignals, ByRef anPatternsLong() As ZenveLor.enuPatternDirection, ByRef asStrategiesLong() As String, ByRef atSymbolsShort() As ZenveLor.tSymbol, ByRef anSignalsShort() As ZenveLor.enuSignals, ByRef anPatternsShort() As ZenveLor.enuPatternDirection, ByRef asStrategiesShort() As String, ByRef bUseSecondList As Boolean) Implements ZenveLor.IOTUtility.GetCurrentSignalsAndPatterns
           moSignalWatch.GetCurrentSignalsAndPatterns(atSymbolsLong, anSignalsLong, anPatternsLong, asStrategiesLong, atSymbolsShort, anSignalsShort, anPatternsShort, asStrategiesShort, bUseSecondList)
       End Sub

       Private Sub IOTUtility_EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short) Implements ZenveLor.IOTUtility.EnableTrendlineAlert
           moSignalWatch.EnableTrendlineAlert(sSymbol, sCountry, sExchange, nSymbolType, nAlertID, bEnable, nAlertLine)
       End Sub

       Private Sub IOTUtility_RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean) Implements ZenveLor.IOTUtility.RemoveTrendlineAlert
           moSignalWatch.RemoveTrendlineAlert(sSymbol, sCountry, sExchange, nSymbolType, nAlertID, bRemoveChart)
       End Sub

       Private Sub IOTUtility_RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nFulcrumID As Integer) Implements ZenveLor.IOTUtility.RemoveFulcrum
           moSignalWatch.RemoveFulcrum(sSymbol, sCountry, sExchange, nSymbolType, nFulcrumID)
       End Sub

       ''' <summary>
       ''' Returns how many periodicity/compression pairs the signal watch reports. The Int32 count
       ''' widens to Int64 on return.
       ''' </summary>
       Private Function IOTUtility_LoadedPCs(ByRef anPeriodicities() As ZenveLor.enuPeriodicity, ByRef anCompressions() As Short) As Int64 Implements ZenveLor.IOTUtility.LoadedPCs
           Dim nSet As Int32, nTemp() As ZenveLor.enuPeriodicity, nComps() As Short

           nSet = moSignalWatch.LoadedPCs(nTemp, nComps)

           ' The output arrays are replaced only when the count is positive, so on 0 the caller's
           ' arrays stay as they were passed.
           If nSet > 0 Then

               anPeriodicities = nTemp
               anCompressions = nComps

           End If

           Return nSet
       End Function

       ''' <summary>
       ''' Wrapped pass-through of the broker name to the signal watch.
       ''' </summary>
       Public Sub SetBroker(ByVal sBroker As String) Implements ZenveLor.IOTUtility.SetBroker
           Dim sError As String = String.Empty

           Try

               moSignalWatch.SetBroker(sBroker)

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       Private Sub IOTUtility_SetEliteTraderConnection(ByVal bConnected As Boolean) Implements ZenveLor.IOTUtility.SetEliteTraderConnection
           moSignalWatch.SetEliteTraderConnection(bConnected)
       End Sub

       ''' <summary>
       ''' True in both SIMULATION_MODE and LAB_MODE. Or on Booleans evaluates both comparisons, so
       ''' Mode is read twice.
       ''' </summary>
       Private Function IOTUtility_SimMode() As Boolean Implements ZenveLor.IOTUtility.SimMode
           Return (moSignalWatch.Mode = ZenveLor.enuMode.SIMULATION_MODE Or moSignalWatch.Mode = ZenveLor.enuMode.LAB_MODE)
       End Function

       Private Sub IOTUtility_RefreshRowFL(ByVal sSymbol As String) Implements ZenveLor.IOTUtility.RefreshRowFL
           moSignalWatch.RefreshRowFL(sSymbol)
       End Sub

       ''' <summary>
       ''' Adds the symbol described by oSymbol using its symbol, country, exchange and type, and
       ''' returns the signal watch's result. oSymbol must not be Nothing, because its properties
       ''' are read directly.
       ''' </summary>
       Private Function IOTUtility_EnsureSymbolInFL(ByVal oSymbol As ZenveLor.INSSymbol) As Boolean Implements ZenveLor.IOTUtility.EnsureSymbolInFL
           Return moSignalWatch.AddSymbol(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)
       End Function

       ''' <summary>
       ''' Swaps the main chart to sSymbol unless that chart is already showing at the requested
       ''' periodicity and compression.
       ''' </summary>
       Private Sub IOTUtility_ReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, _
                                           ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                           ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal bAddSymbolToFL As Boolean) Implements ZenveLor.IOTUtility.ReplaceChart

           ' Returns early when the exact symbol, exchange, type, periodicity and compression are
           ' already charted, so no periodicity change or redraw happens.
           If moSignalWatch.IsCharted(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression) Then Return

           ' In simulation and lab modes the current periodicity and compression are left alone;
           ' only other modes may switch them.
           If Not IOTUtility_SimMode() Then
               ' Switches only when either value differs from the goGlobals main values. For
               ' example, the same periodicity with a main compression of 1 and a requested
               ' compression of 5 triggers a switch.
               If goGlobals.MainPeriodicity <> nPeriodicity OrElse goGlobals.MainCompression <> nCompression Then
                   moSignalWatch.PeriodicityCompression(nPeriodicity, nCompression)
               End If
           End If

           ' Only the symbol string and two False flags go to this call.
           moSignalWatch.ReplaceChart(sSymbol, False, False)
       End Sub

       ''' <summary>
       ''' Switches directly, without the comparison against goGlobals that ReplaceChart makes.
       ''' </summary>
       Private Sub IOTUtility_PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IOTUtility.PeriodicityCompression
           moSignalWatch.PeriodicityCompression(nPeriodicity, nCompression)
       End Sub

       Private Sub IOTUtility_NotificationsAlert(ByVal bEnable As Boolean) Implements ZenveLor.IOTUtility.NotificationsAlert
           moSignalWatch.NotificationsAlert(bEnable)
       End Sub

       ''' <summary>
       ''' Wrapped forward to the signal watch.
       ''' </summary>
       Public Sub PerformDalrizaSubCheck() Implements ZenveLor.IOTUtility.PerformDalrizaSubCheck
           Dim sError As String = String.Empty

           Try

               moSignalWatch.PerformDalrizaSubCheck()

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       Public Sub RefreshBrokerList() Implements ZenveLor.IOTUtility.RefreshBrokerList
           Dim sError As String = String.Empty

           Try

               moSignalWatch.RefreshBrokerList()

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       Private Sub IOTUtility_MainWindowDetails(ByRef oWindow As ZenveLor.IWindowInfo) Implements ZenveLor.IOTUtility.MainWindowDetails
           moSignalWatch.MainWindowDetails(oWindow)
       End Sub

       ''' <summary>
       ''' Returns the main window handle as reported by the signal watch.
       ''' </summary>
       Private Function IOTUtility_MainHandle() As Integer Implements ZenveLor.IOTUtility.MainHandle
           Return moSignalWatch.MainHandle()
       End Function

       Private Sub IOTUtility_MainChartDetails(ByRef oWindow As ZenveLor.IWindowInfo) Implements ZenveLor.IOTUtility.MainChartDetails
           moSignalWatch.MainChartDetails(oWindow)
       End Sub


       ''' <summary>
       ''' Clears the local per-symbol sign cache before the signal watch resets positions. As a
       ''' result, the next SetFLPositionValue for each symbol writes again even if the sign matches
       ''' the old one. On a caught exception the function returns False.
       ''' </summary>
       Public Function ResetOpenPositions() As Boolean Implements ZenveLor.IOTUtility.ResetOpenPositions
           Dim sError As String = String.Empty

           Try
               ' Guards against a cache that has already been set to Nothing.
               If Not mcolPositionFLValues Is Nothing Then
                   mcolPositionFLValues.Clear()
               End If

               Return moSignalWatch.ResetOpenPositions()
           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Function


       ''' <summary>
       ''' Derives a sign value for the position's underlying symbol and writes it to that symbol
       ''' and to goWorld. The write is skipped when mcolPositionFLValues already holds the same
       ''' value for that symbol.
       ''' </summary>
       Public Sub SetFLPositionValue(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IOTUtility.SetFLPositionValue
           Dim sError As String = String.Empty

           Try
               Dim nPL As Single
               Dim nLastPLValue As Int32
               Dim nValue As Integer = 0

               ' Does nothing in MARKET_MODE. The mode is read through this class's own Mode
               ' property.
               If Mode = ZenveLor.enuMode.MARKET_MODE Then Exit Sub

               ' AggregateQuantity is used first; when it is exactly 0, the closeable quantity
               ' stands in. For example, an aggregate of 0 and a closeable quantity of -200 give
               ' nPL = -200.
               nPL = oPosition.AggregateQuantity

               If nPL = 0 Then
                   nPL = oPosition.CloseableQuantity
               End If

               Dim oSymbol As ZenveLor.INSSymbol
               Dim sKey As String

               ' Cases are tested top to bottom and the first true one wins, so a pending order
               ' with no entry price outranks the quantity sign. For example, a pending buy of 100
               ' with an entry price of 0 gives Long_PendingPosition even when nPL is negative. An
               ' entry price of 25.5 with nPL 300 gives Long. If both a pending sell and a pending
               ' buy qualify, the sell case wins.
               Select Case True
                   ' And evaluates both comparisons, and both must hold.
                   Case oPosition.PendingSellQuantity > 0 And oPosition.EntryPrice <= 0

                       nValue = enuSigns.Short_PendingPosition

                   Case oPosition.PendingBuyQuantity > 0 And oPosition.EntryPrice <= 0

                       nValue = enuSigns.Long_PendingPosition

                   Case nPL > 0
                       nValue = enuSigns.Long

                   Case nPL < 0

                       nValue = enuSigns.Short

                   ' Reached when nPL is 0 and no pending quantity qualifies.
                   Case Else

                       nValue = enuSigns.No_Position

               End Select

               ' Uses the same "symbol-country" key form as mcolSymbolObjects, built from the
               ' underlyer, so every position with the same underlyer symbol and country shares
               ' one entry.
               sKey = oPosition.UnderlyerSymbol + "-" + oPosition.UnderlyerCountry

               ' When the cached value equals the new one, nothing is written. The first time a
               ' key is seen, the write always goes ahead.
               If mcolPositionFLValues.Contains(sKey) Then
                   nLastPLValue = CInt(mcolPositionFLValues.Item(sKey))
                   If nLastPLValue = nValue Then Exit Sub
               End If

               ' A fresh symbol object is fetched here rather than taken from mcolSymbolObjects.
               ' If none exists, the cache is left unchanged, so the next call tries again.
               oSymbol = moSignalWatch.GetSymbol(oPosition.UnderlyerSymbol, oPosition.UnderlyerCountry)

               If oSymbol Is Nothing Then Exit Sub

               If Not oSymbol Is Nothing Then
                   ' Writes the sign on the symbol under the name "Pos", then records it in the
                   ' cache, so a later call with the same sign exits early at the comparison
                   ' above.
                   oSymbol.SetLong("Pos", nValue)

                   If mcolPositionFLValues.Contains(sKey) Then
                       ' Item assignment updates an existing key; Add is used only for new keys,
                       ' because it throws on an existing one.
                       mcolPositionFLValues.Item(sKey) = nValue
                   Else
                       mcolPositionFLValues.Add(sKey, nValue)
                   End If

                   ' The global goWorld receives the same value keyed by the symbol text, and the
                   ' symbol object is disposed after both uses.
                   goWorld.SetPosition(oSymbol.Symbol, nValue)
                   oSymbol.Dispose()

               End If

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Tells the signal watch whether the broker reconnected or disconnected, then redraws all
       ''' charts in either case.
       ''' </summary>
       Public Sub RelayBrokerConnection(ByVal bConnection As Boolean) Implements ZenveLor.IOTUtility.RelayBrokerConnection
           Dim sError As String = String.Empty

           Try

               If bConnection Then moSignalWatch.BrokerReconnected() Else moSignalWatch.BrokerDisconnected()

               moSignalWatch.RefreshCharts()

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       Public Sub RelayEliteConnection(ByVal bConnection As Boolean) Implements ZenveLor.IOTUtility.RelayEliteConnection
           Dim sError As String = String.Empty

           Try

               ' The only Nothing check on moSignalWatch in the class, so this method returns
               ' quietly if called after Dispose.
               If moSignalWatch Is Nothing Then Exit Sub

               moSignalWatch.EliteConnectionUpdate(bConnection)

           Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
       End Sub

       ''' <summary>
       ''' Returns the signal watch's answer; a caught exception gives False.
       ''' </summary>
       Public Function DoBrokerageAgreementCheck() As Boolean Implements ZenveLor.IOTUtility.DoBrokerageAgreementCheck
           Dim sError As String = String.Empty
           Dim bResults As Boolean
           Try

               bResults = moSignalWatch.DoBrokerageAgreementCheck()

           Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
               modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace + vbCrLf + vbCrLf + _
                 "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
           End Try
           Return bResults
       End Function

       ''' <summary>
       ''' Passes through six ByRef outputs for the signal watch to fill: signal and entry dates,
       ''' advisor, closest stop name and level, and chart template. The Boolean result comes back
       ''' unchanged.
       ''' </summary>
       Private Function IOTUtility_CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean Implements ZenveLor.IOTUtility.CurrentOrderDetails
           Return moSignalWatch.CurrentOrderDetails(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, dSignalDate, dEntryDate, nAdvisor, sClosestStop, fClosestStopLevel, sChartTemplate)
       End Function

       Private Sub IOTUtility_SwitchSessionsView(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements ZenveLor.IOTUtility.SwitchSessionsView
           moSignalWatch.SwitchSessionsView(sSymbol, sCountry, sExchange, nSymbolType)
       End Sub

       ''' <summary>
       ''' The four order helpers delegate to shared COrderUtils functions and hold no state.
       ''' </summary>
       Private Function IOTUtility_OrderTypeToString(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As String Implements ZenveLor.IOTUtility.OrderTypeToString
           Return COrderUtils.OrderTypeToString(nOrderType)
       End Function

       Private Function IOTUtility_OrderTIFToString(ByVal nOrderTIF As ZenveLor.IOrder.enuTimeInForce) As String Implements ZenveLor.IOTUtility.OrderTIFToString
           Return COrderUtils.OrderTIFToString(nOrderTIF)
       End Function

       Private Function IOTUtility_IsLimitOrder(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Boolean Implements ZenveLor.IOTUtility.IsLimitOrder
           Return COrderUtils.IsLimitOrder(nOrderType)
       End Function

       Private Function IOTUtility_IsStopOrder(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Boolean Implements ZenveLor.IOTUtility.IsStopOrder
           Return COrderUtils.IsStopOrder(nOrderType)
       End Function

       ''' <summary>
       ''' Reads the signal watch's mode on every access with no caching. On a caught exception it
       ''' returns the enum's default value.
       ''' </summary>
       Public ReadOnly Property Mode() As ZenveLor.enuMode Implements ZenveLor.IOTUtility.Mode
           Get
               Dim sError As String = String.Empty

               Try

                   Mode = moSignalWatch.Mode

               Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                   modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                     "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
               End Try
           End Get

       End Property

       ''' <summary>
       ''' Asks for the main chart details and returns that window's handle. If no window info comes
       ''' back, the getter ends without Return and yields 0.
       ''' </summary>
       Private ReadOnly Property IOTUtility_ActiveChartHandle As Int32 Implements ZenveLor.IOTUtility.ActiveChartHandle
           Get
               Dim oWindow As ZenveLor.IWindowInfo = Nothing

               moSignalWatch.MainChartDetails(oWindow)

               If Not oWindow Is Nothing Then
                   Return oWindow.Handle
               End If
           End Get
       End Property

       ''' <summary>
       ''' Read from the global goSecurity on each access; a caught exception gives False.
       ''' </summary>
       Public ReadOnly Property ProUser() As Boolean Implements ZenveLor.IOTUtility.ProUser
           Get
               Dim sError As String = String.Empty

               Try

                   ProUser = goSecurity.AuthorizedPRO()

               Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                   modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                     "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
               End Try
           End Get
       End Property

       ''' <summary>
       ''' Returns the value stored at construction, wrapped the same way as the other properties.
       ''' </summary>
       Public ReadOnly Property CustNum() As Int32 Implements ZenveLor.IOTUtility.CustNum
           Get
               Dim sError As String = String.Empty

               Try
                   CustNum = mnCustNum

               Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                   modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + _
                     "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError)
               End Try
           End Get
       End Property

       ''' <summary>
       ''' Only SIMULATION_MODE uses the lab profile name. LAB_MODE and all other modes use
       ''' ProfileName, unlike SimMode, which groups simulation with lab.
       ''' </summary>
       Private ReadOnly Property IOTUtility_ProfileName() As String Implements ZenveLor.IOTUtility.ProfileName
           Get
               If moSignalWatch.Mode <> ZenveLor.enuMode.SIMULATION_MODE Then
                   IOTUtility_ProfileName = moSignalWatch.ProfileName
               Else
                   IOTUtility_ProfileName = moSignalWatch.NewLabProfileName
               End If
           End Get
       End Property

       ''' <summary>
       ''' Forwards the credentials and returns the signal watch's result, passing the five ByRef
       ''' arguments through for it to fill.
       ''' </summary>
       Friend Function GetMyCDKeys(ByVal sDalrizaID As String, ByVal sPassword As String, ByRef bAnyNewKey As Boolean, ByRef sName As String, ByRef lCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String) As Boolean
           Return moSignalWatch.GetMyCDKeys(sDalrizaID, sPassword, bAnyNewKey, sName, lCustNum, bGXTrader, sDalrizaPW)
       End Function

       ''' <summary>
       ''' bNewKey is ByRef and is passed through together with the key string.
       ''' </summary>
       Friend Function ProcessKey(ByVal sKey As String, ByRef bNewKey As Boolean) As Boolean
           Return moSignalWatch.ProcessKey(sKey, bNewKey)
       End Function

   End Class
