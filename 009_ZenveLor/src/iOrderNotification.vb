Imports System.Runtime.InteropServices

''' <summary>
''' Represents an order notification.
''' </summary>
''' <remarks>
''' </remarks>
<Guid("DFBEE17D-5592-4F0D-B4D8-C50BEEDCB4B3")> Public Interface IOrderNotification
    Inherits IComparable

    ''' <summary>
    ''' Gets and sets the account name for the order.
    ''' </summary>
    ''' <value>The account name for the order.</value>
    ''' <remarks></remarks>
    Property AccountName() As String

    ''' <summary>
    ''' Gets and sets the symbol for the order.
    ''' </summary>
    ''' <value>The symbol.</value>
    ''' <remarks></remarks>
    Property Symbol() As String

    ''' <summary>
    ''' Gets and sets the country to which the order refers.
    ''' </summary>
    ''' <value>The country to which the order refers.</value>
    ''' <remarks></remarks>
    Property Country() As String

    ''' <summary>
    ''' Gets and sets the exchange on which the order will be executed.
    ''' </summary>
    ''' <value>The exchange name.</value>
    ''' <remarks>This can be used for order routing in the future; for now it is used
    ''' exclusively in identifying orders in collections.</remarks>
    Property Exchange() As String

    ''' <summary>
    ''' Gets and sets the symbol type for the order symbol.
    ''' </summary>
    ''' <value>The symbol type.</value>
    ''' <remarks></remarks>
    Property SymbolType() As enuSymbolType

    ''' <summary>
    ''' Gets and sets the periodicity for the order instrument.
    ''' </summary>
    ''' <remarks>This only applies to intraday symbols; other symbols must set periodicity to invalid.</remarks>
    Property Periodicity() As enuPeriodicity

    ''' <summary>
    ''' Gets and sets the compression for the order order instrument.
    ''' </summary>
    ''' <remarks>This only applies to intraday symbols; other symbols must set periodicity to invalid.</remarks>
    Property Compression() As Short

    ''' <summary>
    ''' Gets and sets the date with which the order is associated.
    ''' </summary>
    ''' <value>The date to which the order refers.</value>
    ''' <remarks></remarks>
    Property [Date]() As Date


    ''' <summary>
    ''' Gets and sets the profit target price level.
    ''' </summary>
    ''' <value>The profit target price level.</value>
    ''' <remarks></remarks>
    Property ProfitStopLevel() As Double

    ''' <summary>
    ''' Gets and sets the stop loss price level.
    ''' </summary>
    ''' <value>The stop loss price level.</value>
    ''' <remarks></remarks>
    Property LossStopLevel() As Double

''' <summary>
''' Gets and sets whether this notification has been acknowledged by client and is waiting to be rebuilt server side
''' </summary>
''' <value>Boolean</value>
Property Acknowledged() As Boolean

End Interface

''' <summary>
''' Defines the collection of order notifications.
''' </summary>
<Guid("14544D58-BF0A-48E1-AD76-C1692C1519A0")> Public Interface IOrderNotificationCollection

    ''' <summary>
    ''' Remove all notifications from the collection.
    ''' </summary>
    Sub ClearNotifications()

    ''' <summary>
    ''' Remove the specified notification.
    ''' </summary>
    ''' <param name="sAccountName">The account name for the item to remove.</param>
    ''' <param name="sSymbol">The symbol for the item to remove.</param>
    ''' <param name="nSymbolType">The symbol type for the item to remove.</param>
    ''' <param name="dDate">The date for the item to remove.</param>
    ''' <remarks></remarks>
    Sub RemoveNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date)

    ''' <summary>
    ''' Returns True if the collection contains a notification with a matching sSymbol, SymbolType, and Date; False otherwise.
    ''' </summary>
    ''' <param name="sAccountName">The account name.</param>
    ''' <param name="sSymbol">The symbol.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    ''' <param name="dDate">The date to check.</param>
    ''' <remarks></remarks>
    Function ContainsNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date) As Boolean

    ''' <summary>
    ''' Add the specified notification.  A check is performed to ensure that a notification with a matching account name, symbol, symbol type and date doesn't already exist.
    ''' </summary>
    ''' <param name="oNotification">The notification to add to the collection.</param>
    ''' <remarks></remarks>
    Sub AddNotification(ByVal oNotification As IOrderNotification)

    ''' <summary>
    ''' Returns a list of notifications for the specified account.
    ''' </summary>
    ''' <param name="sAccountName">The account from which to choose notifications.</param>
    ''' <remarks></remarks>
    Function NotificationsByAccount(ByVal sAccountName As String) As IOrderNotification()

    ''' <summary>
    ''' Access the notification of the specified name, sybol, country, exchange, symbol type.
    ''' </summary>
    ''' <param name="sAccountName">The account from which to access a notification.</param>
    ''' <param name="sSymbol">The symbol for which to access a notification.</param>
    ''' <param name="sCountry">The country for which to access a notification.</param>
    ''' <param name="sExchange">The exchange for which to access a notification.</param>
    ''' <param name="nSymbolType">The symbol type for which to access a notification.</param>
    ''' <param name="dDate">The date for which to access a notification.</param>
    ''' <remarks></remarks>
    Property Notification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date) As IOrderNotification

    ''' <summary>
    ''' Bulk access to notifications.
    ''' </summary>
    ReadOnly Property Notifications() As IOrderNotification()

    ''' <summary>
    ''' Get the number of notifications.
    ''' </summary>
    ReadOnly Property NumNotifications() As Integer

End Interface
