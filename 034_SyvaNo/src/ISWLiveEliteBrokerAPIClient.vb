Option Strict On
Option Explicit On

Imports SWLiveBase

''' <summary>
''' The host of a CSWLiveEliteBrokerAPI. The API runs each notification through OperationInvoke,
''' which calls the delegate (bound to one of the notification members below) on the host's own
''' thread; Error takes the API's error reports at once.
''' </summary>
Public Interface ISWLiveEliteBrokerAPIClient
    Sub OperationInvoke(ByVal oDelegate As [Delegate], ByVal ParamArray aoArgs() As Object)
    Sub [Error](ByVal sMessage As String)

    Sub Connected()
    Sub Disconnected(ByVal sReason As String)
    Sub Status(ByVal sStatus As String)
    Sub AccountUpdated(ByVal oAccount As ISWLiveEliteAccount)
    Sub AccountRemoved(ByVal oAccount As ISWLiveEliteAccount)
    Sub PositionUpdated(ByVal oPosition As ISWLiveElitePosition)
    Sub PositionRemoved(ByVal oPosition As ISWLiveElitePosition)
    Sub OrderUpdated(ByVal oOrder As ISWLiveEliteOrder)
    Sub AccountsProgress(ByVal nProgress As Integer, ByVal aoAccounts() As ISWLiveEliteAccount, ByVal bComplete As Boolean)
    Sub OpenPositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean)
    Sub HistPositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean)
    Sub OpenOrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean)
    Sub HistOrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean)
End Interface
