Imports System.Runtime.InteropServices

''' <summary>
''' Observer for order notifications. Every call passes an IOrder, not an IOrderNotification.
''' Name must be unique per handler, as its documentation states.
''' </summary>
<Guid("B8B6603F-A4F2-4BF7-BA75-EF6BBBBE4D6A")> Public Interface IOrderNotificationEventsNotify

    ''' <summary>
    ''' An order notification was submitted and posted into order notifications.
    ''' </summary>
    Sub OrderNotificationSubmitted(ByVal oOrder As IOrder)

    ''' <summary>
    ''' An order notification was acknowledged by a VA engine.
    ''' </summary>
    Sub OrderNotificationAcknowledged(ByVal oOrder As IOrder)

    ''' <summary>
    ''' An order notification was removed from the order notification list.
    ''' </summary>
    Sub OrderNotificationRemoved(ByVal oOrder As IOrder)


    ''' <summary>
    ''' An order notification was added to the order history.
    ''' </summary>
    Sub OrderNotificationHistoryAdded(ByVal oOrder As IOrder)

    ''' <summary>
    ''' An order notification was deleted from the order history list.
    ''' </summary>
    Sub OrderNotificationHistoryDeleted(ByVal oOrder As IOrder)

    ''' <summary>
    ''' Gets the unique name for this event handler.
    ''' </summary>
    ReadOnly Property Name() As String

End Interface
