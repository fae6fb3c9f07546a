' Declares a COM-visible contract, fixed by its Guid, for a broker client that connects with
' credentials and settings, exposes accounts, orders and positions as collections, and acts on
' them by account name or by a symbol key. Many operations return a Boolean and put message text
' in a ByRef sError, but Disconnect, SetDefaultAccount, PlaceOrder and GetBrokerSymbol have no
' such text channel. Listeners subscribe through Advise methods that hand back a string handle for
' the matching Unadvise call. Symbol-scoped members share a key of symbol, country, exchange and
' enuSymbolType.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

''' <summary>
''' Inherits IDisposable, so a client can be released with Using or Dispose.
''' </summary>
<Guid("7A60969D-BA8C-494F-A2E7-6AD768F29E52")> Public Interface IBrokerClient
  Inherits IDisposable

  ReadOnly Property Name() As String

  ReadOnly Property Broker() As String

  ReadOnly Property PaperBased() As Boolean

  ReadOnly Property AllowMultiLegOrders() As Boolean

  ReadOnly Property AllowNaked() As Boolean

  ''' <summary>
  ''' Read-only here, so no member of this interface sets connection state directly.
  ''' </summary>
  ReadOnly Property Connected() As Boolean

  ''' <summary>
  ''' Failure details come back through the ByRef bUnrecoverableError and sError, not through the
  ''' Boolean result.
  ''' </summary>
  Function Connect( _
    ByVal sUserID As String, _
    ByVal sPassword As String, _
    ByVal sBrokerName As String, _
    ByVal sHost As String, _
    ByVal nPort As Integer, _
    ByVal nClientID As Integer, _
    ByVal sToken As String, _
    ByVal sTokenSecret As String, _
    ByVal nTimeout As Integer, _
    ByVal fMaxLeverage As Single, _
    ByVal sForexSpotCode As String, _
    ByVal sForexContributor As String, _
    ByVal sPrimaryExchange As String, _
    ByVal sDefaultCurrency As String, _
    ByRef bUnrecoverableError As Boolean, _
    ByRef sError As String) As Boolean

  ''' <summary>
  ''' Unlike Connect, this returns only a Boolean, with no error text.
  ''' </summary>
  Function Disconnect() As Boolean

  Sub ShowAccountInfo()

  Sub ShowPositionInfo()

  Sub ShowOrderInfo()

  ''' <summary>
  ''' A single IAccount, while SetDefaultAccount and AddAccount's bDefaultAccount flag refer to the
  ''' default by name or by flag.
  ''' </summary>
  ReadOnly Property DefaultAccount() As IAccount

  ReadOnly Property AccountCollection() As IAccountCollection

  ''' <summary>
  ''' All four order collections share the IOrderCollection type, so open and historical orders and
  ''' confirmations can be handled by the same code.
  ''' </summary>
  ReadOnly Property OpenConfirmationCollection() As IOrderCollection

  ReadOnly Property OpenOrderCollection() As IOrderCollection

  ReadOnly Property HistConfirmationCollection() As IOrderCollection

  ReadOnly Property HistOrderCollection() As IOrderCollection

  ReadOnly Property OpenPositionCollection() As IPositionCollection

  ''' <summary>
  ''' Unlike orders, historical positions use a different collection type from open ones.
  ''' </summary>
  ReadOnly Property HistPositionCollection() As IPositionHistCollection

  Function EditSettings() As Boolean

  ReadOnly Property TradePlanManager() As ITradePlanManager

  ''' <summary>
  ''' A parameterless Function rather than a property.
  ''' </summary>
  Function OrderSupport() As IOrderSupport

  ReadOnly Property Country() As String

  ReadOnly Property UserID() As String
  ''' <summary>
  ''' UserID, Password, Timeout, Host, Port and ClientID match the names and types of Connect's
  ''' parameters.
  ''' </summary>
  ReadOnly Property Password() As String
  ReadOnly Property Timeout() As Integer
  ReadOnly Property Host() As String
  ReadOnly Property Port() As Integer
  ReadOnly Property ClientID() As Integer
  ReadOnly Property UsesSeperateHost() As Boolean

  ReadOnly Property UsesForexTranslation() As Boolean

  ''' <summary>
  ''' Single, the same type as Connect's fMaxLeverage.
  ''' </summary>
  ReadOnly Property MaxLeverage() As Single

  ''' <summary>
  ''' These two match Connect's sForexSpotCode and sForexContributor.
  ''' </summary>
  ReadOnly Property ForexSpotCode() As String
  ReadOnly Property ForexContributor() As String

  ''' <summary>
  ''' sOrderToken and aoOrdersToSubmit are ByRef, so the implementation can return a token and
  ''' replace the list reference itself.
  ''' </summary>
  Function PlaceOrder(ByVal oOrderDetails As CTypePlaceOrderDetails, ByRef sOrderToken As String, ByRef aoOrdersToSubmit As System.Collections.Generic.List(Of ITradePlanOrder)) As Boolean
  ''' <summary>
  ''' Identifies the order by its number string, the same key that CancelOrder takes.
  ''' </summary>
  Function ReplaceOrder(ByVal sOrderNumber As String, ByVal oOrderDetails As CTypePlaceOrderDetails, ByRef sError As String) As Boolean

  Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean

  ''' <summary>
  ''' This overload narrows by exchange and symbol type. The next one matches only account, symbol
  ''' and country.
  ''' </summary>
  Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
  Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByRef sError As String) As Boolean
  ''' <summary>
  ''' Takes the same parameters as the first CancelOrders overload, but the symbol is matched by
  ''' underlyer.
  ''' </summary>
  Function CancelOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
  ''' <summary>
  ''' Scoped to one account name and to no symbol key.
  ''' </summary>
  Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean

  ''' <summary>
  ''' Uses the same five-part account and symbol key as CancelOrdersByUnderlyer, plus a flag that
  ''' concerns cancel failures.
  ''' </summary>
  Function CloseEntirePosition( _
    ByVal sAccountName As String, _
    ByVal sUnderlyer As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal bIgnoreCancelFailure As Boolean, _
    ByRef sError As String) As Boolean

  ''' <summary>
  ''' Takes a position object instead of a name-based key.
  ''' </summary>
  Function CloseSubPosition(ByVal oSubPosition As IPosition, ByRef sError As String) As Boolean

  ''' <summary>
  ''' These three take the same arguments and differ only in which side of the account's positions
  ''' they name.
  ''' </summary>
  Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
  Function CloseLongPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
  Function CloseShortPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean

  ''' <summary>
  ''' Takes no account name, unlike the account-scoped close methods above.
  ''' </summary>
  Function CloseAllPositions(ByRef sError As String) As Boolean

  ''' <summary>
  ''' oCommissions is ByRef, so the implementation may replace the caller's reference.
  ''' </summary>
  Function AddAccount(ByVal sAccountName As String, ByVal sAccountNumber As String, ByVal dCash As Double, ByRef oCommissions As ICommissions, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByVal dDate As Date, ByRef sError As String) As Boolean

  Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean

  ''' <summary>
  ''' Returns only a Boolean, with no sError to explain a failure.
  ''' </summary>
  Function SetDefaultAccount(ByVal sAccountName As String) As Boolean

  Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean

  Function DeleteAllAccounts(ByRef sError As String) As Boolean
  ''' <summary>
  ''' Has no result and no error text, so callers get no failure report from it.
  ''' </summary>
  Sub CloseManagers()

  ''' <summary>
  ''' Keep sHandle, because the matching Unadvise call takes only the handle and not the notify
  ''' object. This holds for every Advise and Unadvise pair below.
  ''' </summary>
  Sub AdviseBrokerEvents(ByVal oNotify As IBrokerEventsNotify, ByRef sHandle As String)

  Sub UnadviseBrokerEvents(ByVal sHandle As String)

  Sub AdviseAccountEvents(ByVal oNotify As IAccountEventsNotify, ByRef sHandle As String)

  Sub UnadviseAccountEvents(ByVal sHandle As String)

  Sub AdviseOrderEvents(ByVal oNotify As IOrderEventsNotify, ByRef sHandle As String)

  Sub UnadviseOrderEvents(ByVal sHandle As String)

  Sub AdviseOrderNotificationEvents(ByVal oNotify As IOrderNotificationEventsNotify, ByRef sHandle As String)

  Sub UnadviseOrderNotificationEvents(ByVal sHandle As String)

  Sub AdvisePositionEvents(ByVal oNotify As IPositionEventsNotify, ByRef sHandle As String)

  Sub UnadvisePositionEvents(ByVal sHandle As String)

  Sub ImportPortfolio(ByVal sDBPath As String)

  Sub ShowNotifications()

  ''' <summary>
  ''' Answers per enuMode value, so a caller can check support before relying on a mode.
  ''' </summary>
  Function SupportedMode(ByVal nMode As enuMode) As Boolean

  ''' <summary>
  ''' Adds by object, while ClearOpenNotifications below works by account and symbol key.
  ''' </summary>
  Sub AddOpenNotification(ByVal oNotification As IOrderNotification)

  Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

  ''' <summary>
  ''' Reports problems through sError, with the Boolean as the outcome.
  ''' </summary>
  Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByRef sError As String) As Boolean

  ''' <summary>
  ''' This one takes a single four-part symbol key. ProcessEntirePortfolio takes only periodicity
  ''' and compression.
  ''' </summary>
  Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

  Sub ProcessEntirePortfolio(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

  ''' <summary>
  ''' Takes the same symbol key, periodicity and compression as ProcessSymbolPortfolio, adds sError,
  ''' and returns a Boolean.
  ''' </summary>
  Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean

  ''' <summary>
  ''' Maps the four-part symbol key to a single String and has no error channel.
  ''' </summary>
  Function GetBrokerSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
  ''' <summary>
  ''' Takes only an account name and returns nothing.
  ''' </summary>
  Sub UpdateEquityCurve(ByVal sAccountName As String)
End Interface
