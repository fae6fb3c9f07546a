' Runs the GXTrader brokerage client against a FIX acceptor on this machine and trades through
' IBrokerClient. Each test builds the client with a new brokerage database and a
' thread-synchronisation window, starts the acceptor on a free port and writes that port into the
' web INI. It then connects, answering the login window from an Application.Idle handler, which
' can only fire while messages are pumped during Connect. WaitFor pumps messages until an order
' reaches the expected state, because the client handles order events on this thread. Every test
' disconnects the client and stops the acceptor in a Finally block.
Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports SyvaNo
Imports ElroVan
Imports FixAcceptorStandIn

''' <summary>
''' The GXTrader client as the brokerage engine makes it, logging on through its login window to
''' the FIX server's stand-in (the gateway the web INI names, then the trader's encrypted session)
''' and trading through IBrokerClient.
''' </summary>
Public Class GXTraderTests
    ''' <summary>
    ''' The account the acceptor is created with, holding 100000 in cash; the asserts look it up by
    ''' this name.
    ''' </summary>
    Private Const ACCOUNT As String = "GX1001"

    ''' <summary>A stand-in server on a free port of this machine, named in the web INI's gateway list.</summary>
    Private Shared Function StartServer() As FixAcceptor
        ' Port 0 lets the system pick a free port, and the port actually bound is read from
        ' oServer.Port, so Start must run before the INI is written.
        Dim oServer As New FixAcceptor("127.0.0.1", 0, "trader", "secret", ACCOUNT, 100000)
        oServer.Start()
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        ' The section gives the same acceptor port twice, once as Port and once as gateway 0's
        ' port.
        File.WriteAllText(Path.Combine(msDir, "Database", "VTWeb.INI"),
                          "[FIXServer-IB]" & vbCrLf & "Port=" & oServer.Port & vbCrLf & "GatewayAddress_0=127.0.0.1" & vbCrLf & "GatewayPort_0=" & oServer.Port & vbCrLf)
        Return oServer
    End Function

    ''' <summary>Connect as the engine calls it, the login window answered with the user and password given.</summary>
    Private Shared Function Connect(ByVal oClient As IBrokerClient, ByVal sUser As String, ByVal sPassword As String, ByRef bUnrecoverable As Boolean, ByRef sError As String) As Boolean
        ' The handler runs on every Idle and fills each visible login window; ToList copies
        ' OpenForms first, because clicking login can close a form while the loop runs.
        Dim oFill As EventHandler = Sub(s, e)
                                        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If TypeOf oForm Is frmWELRITECLogin AndAlso oForm.Visible Then
                                                oForm.Controls("txtUserID").Text = sUser
                                                oForm.Controls("txtPassword").Text = sPassword
                                                CType(oForm.Controls("cmdLogin"), Button).PerformClick()
                                            End If
                                        Next
                                    End Sub
        ' The handler is removed in Finally, so a later Connect does not get these credentials
        ' filled in.
        AddHandler Application.Idle, oFill
        Try
            ' The result is the Boolean return value together with the ByRef flag and the error
            ' text.
            Return oClient.Connect("", "", "", "", 0, 0, "", "", 20, 0, "", "", "", "", bUnrecoverable, sError)
        Finally
            RemoveHandler Application.Idle, oFill
        End Try
    End Function

    Private Shared Function NewClient(ByVal oMarket As CMadeMarket) As IBrokerClient
        Dim oDB As DAO.Database = NewBrokerageDB()
        goProcess = New VelnoMex.CBusy
        ' The window the client hands its messages to, made on this (the user interface's) thread.
        Dim oThreadSynch As New VelnoMex.frmThreadSynch
        ' Reading Handle creates the window handle now, on this thread, so messages sent to it are
        ' handled by this thread's message pump.
        oThreadSynch.ctlThreadSynchronization.Handle.ToInt64()
        Return New CTranscendClient(oMarket.DataManager, MadeObject(Of IAnalyzeManager).Make(), oMarket.Utility(enuMode.REAL_MODE), Nothing, New CNotificationManager, oDB, oThreadSynch)
    End Function

    ''' <summary>Pumps the window messages until the condition holds (the client's handlers run on this thread).</summary>
    Private Shared Sub WaitFor(ByVal fnDone As Func(Of Boolean))
        ' WaitFor gives up after 20 seconds without throwing, and the caller's next assert reports
        ' the timeout.
        Dim dEnd As Date = Now.AddSeconds(20)
        Do Until fnDone() OrElse Now > dEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub TheTraderLogsOnAndGetsTheServersAccount()
        Dim oServer As FixAcceptor = Nothing
        Dim oClient As IBrokerClient = NewClient(New CMadeMarket)
        oServer = StartServer()
        Try
            Dim sError As String = "", bUnrecoverable As Boolean
            Assert.True(Connect(oClient, "trader", "secret", bUnrecoverable, sError), sError)
            ' After logon the client should hold the acceptor's account, with its cash, as the
            ' default account.
            Assert.True(oClient.AccountCollection.ContainsAccount(ACCOUNT))
            Assert.Equal(100000.0, oClient.AccountCollection.Account(ACCOUNT).CurrentCash)
            Assert.Equal(ACCOUNT, oClient.DefaultAccount.AccountName)
        Finally
            oClient.Disconnect()
            oServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        Dim oClient As IBrokerClient = NewClient(New CMadeMarket)
        Dim oServer As FixAcceptor = StartServer()
        Try
            Dim sError As String = "", bUnrecoverable As Boolean
            ' With the wrong password, Connect returns False, sets the acceptor's refusal text and
            ' sets the unrecoverable flag.
            Assert.False(Connect(oClient, "trader", "guess", bUnrecoverable, sError))
            Assert.Equal("Invalid trader login.", sError)
            Assert.True(bUnrecoverable)
        Finally
            oClient.Disconnect()
            oServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AnOrderIsAcknowledgedAndCancelled()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("IBM", 100, 101, 102)
        Dim oClient As IBrokerClient = NewClient(oMarket)
        Dim oServer As FixAcceptor = StartServer()
        Try
            Dim sError As String = "", bUnrecoverable As Boolean
            Assert.True(Connect(oClient, "trader", "secret", bUnrecoverable, sError), sError)

            ' A day buy limit order for 100 shares at 99.5, below the last price of 102, is
            ' expected to stay working at the acceptor, as the count of 1 below checks.
            Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = "IBM", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
                .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuLimit, .nOrderTIF = IOrder.enuTimeInForce.enuDay,
                .sOrderRoute = VelnoMex.COrderUtils.DefaultRoute, .fQuantity = 100, .dLimitPrice = 99.5, .dLastPrice = 102, .sAccountName = ACCOUNT}
            Dim sToken As String = ""
            Assert.True(oClient.PlaceOrder(oDetails, sToken, Nothing), sToken)
            ' The placed order is the first open order; WaitFor pumps messages until its
            ' acknowledgement arrives.
            Dim oOrder As IOrder = oClient.OpenOrderCollection.Orders(0)
            WaitFor(Function() oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderAcknowleged)
            Assert.Equal(IOrder.enuOrderEvent.enuOrderAcknowleged, oOrder.OrderEvent)
            Assert.Equal(1, oServer.WorkingOrders(ACCOUNT).Count)

            ' Replaced at the server: the order goes on under its new number, at the new limit.
            oDetails.dLimitPrice = 99.25
            ' The replace uses the current order number; the order is then read again from the
            ' open list, because it goes on under a new number.
            Assert.True(oClient.ReplaceOrder(oOrder.OrderNumber, oDetails, sError), sError)
            oOrder = oClient.OpenOrderCollection.Orders(0)
            WaitFor(Function() oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderAcknowleged)
            Assert.Equal(IOrder.enuOrderEvent.enuOrderAcknowleged, oOrder.OrderEvent)
            Assert.Equal(99.25, oOrder.LimitPrice)
            Assert.True(oServer.WorkingOrders(ACCOUNT).ContainsKey(oOrder.OrderNumber))

            Assert.True(oClient.CancelOrder(oOrder.OrderNumber, sError), sError)
            ' Cancel is checked at once, with no WaitFor: the open list is empty, the history
            ' holds the cancelled order, and the acceptor has no working orders left.
            Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
            Assert.Equal(IOrder.enuOrderEvent.enuOrderCanceled, oClient.HistOrderCollection.Orders(0).OrderEvent)
            Assert.Equal(0, oServer.WorkingOrders(ACCOUNT).Count)
        Finally
            oClient.Disconnect()
            oServer.Stop()
        End Try
    End Sub
End Class
