Option Strict Off
Option Explicit On

Imports SWLiveBase

''' <summary>
''' The Elite trade server API as the brokerage engine holds it: a CSWLiveEliteBrokerAPI whose
''' notifications run on the thread of oThreadSynch (the engine's frmThreadSynch; on the calling
''' thread without one), and whose connecting and disconnecting are relayed to
''' delEliteConnection (True when the server is reached, False when the connection is lost).
''' </summary>
Public Class CSWLiveTradeServerAPI
    Inherits CSWLiveEliteBrokerAPI

    Public Sub New(ByVal delEliteConnection As Action(Of Boolean), ByVal oThreadSynch As Object)
        MyBase.New(New CHost(delEliteConnection, oThreadSynch))
    End Sub

    Private Class CHost
        Implements ISWLiveEliteBrokerAPIClient

        ''' <summary>How long a notification waits for the synch thread, in milliseconds.</summary>
        Private Const INVOKE_TIMEOUT As Integer = 30000

        Private ReadOnly mdelEliteConnection As Action(Of Boolean)
        Private ReadOnly moThreadSynch As Object

        Friend Sub New(ByVal delEliteConnection As Action(Of Boolean), ByVal oThreadSynch As Object)
            mdelEliteConnection = delEliteConnection
            moThreadSynch = oThreadSynch
        End Sub

        Private Sub OperationInvoke(ByVal oDelegate As [Delegate], ByVal ParamArray aoArgs() As Object) Implements ISWLiveEliteBrokerAPIClient.OperationInvoke
            If moThreadSynch Is Nothing Then
                oDelegate.DynamicInvoke(aoArgs)
            Else
                moThreadSynch.InvokeSafe(oDelegate, aoArgs, INVOKE_TIMEOUT, Nothing)
            End If
        End Sub

        Private Sub [Error](ByVal sMessage As String) Implements ISWLiveEliteBrokerAPIClient.Error
            ZenveLor.modOTError.Log("Elite trade server: {0}", sMessage)
        End Sub

        Private Sub Connected() Implements ISWLiveEliteBrokerAPIClient.Connected
            If mdelEliteConnection IsNot Nothing Then mdelEliteConnection(True)
        End Sub

        Private Sub Disconnected(ByVal sReason As String) Implements ISWLiveEliteBrokerAPIClient.Disconnected
            If mdelEliteConnection IsNot Nothing Then mdelEliteConnection(False)
        End Sub

        ' The engine takes the server's accounts, positions and orders from its own broker
        ' clients; these reports are not used by it.
        Private Sub Status(ByVal sStatus As String) Implements ISWLiveEliteBrokerAPIClient.Status
        End Sub
        Private Sub AccountUpdated(ByVal oAccount As ISWLiveEliteAccount) Implements ISWLiveEliteBrokerAPIClient.AccountUpdated
        End Sub
        Private Sub AccountRemoved(ByVal oAccount As ISWLiveEliteAccount) Implements ISWLiveEliteBrokerAPIClient.AccountRemoved
        End Sub
        Private Sub PositionUpdated(ByVal oPosition As ISWLiveElitePosition) Implements ISWLiveEliteBrokerAPIClient.PositionUpdated
        End Sub
        Private Sub PositionRemoved(ByVal oPosition As ISWLiveElitePosition) Implements ISWLiveEliteBrokerAPIClient.PositionRemoved
        End Sub
        Private Sub OrderUpdated(ByVal oOrder As ISWLiveEliteOrder) Implements ISWLiveEliteBrokerAPIClient.OrderUpdated
        End Sub
        Private Sub AccountsProgress(ByVal nProgress As Integer, ByVal aoAccounts() As ISWLiveEliteAccount, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerAPIClient.AccountsProgress
        End Sub
        Private Sub OpenPositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerAPIClient.OpenPositionsProgress
        End Sub
        Private Sub HistPositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerAPIClient.HistPositionsProgress
        End Sub
        Private Sub OpenOrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerAPIClient.OpenOrdersProgress
        End Sub
        Private Sub HistOrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerAPIClient.HistOrdersProgress
        End Sub
    End Class

End Class
