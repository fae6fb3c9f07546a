Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTInteractiveBrokers110

''' <summary>The Interactive Brokers client as the brokerage engine makes it, on the TWS stand-in (out/tws).</summary>
Public Class InteractiveBrokersTests
    Implements IDisposable

    Private ReadOnly moTWS As Process
    Private ReadOnly mnPort As Integer

    Public Sub New()
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        mnPort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Dim sTWS As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "tws"))
        moTWS = Process.Start(New ProcessStartInfo(sTWS, mnPort & " DU100001") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' It is up once it says where it listens.
        moTWS.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not moTWS.HasExited Then moTWS.Kill()
        moTWS.WaitForExit()
    End Sub

    Private Function ConnectedClient(ByVal colEvents As List(Of String)) As IBrokerClient
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oClient As IBrokerClient = New CIBClient(Nothing, MadeObject(Of IAnalyzeManager).Make(), Utility("IBM"), Nothing, New SyvaNo.CNotificationManager, oDB, ThreadSynch())
        Dim sHandle As String = ""
        oClient.AdviseOrderEvents(OrderListener(colEvents), sHandle)
        Dim sError As String = "", bUnrecoverable As Boolean
        Assert.True(oClient.Connect("", "", "", "127.0.0.1", mnPort, 1, "", "", 10, 0, "", "", "SMART", "USD", bUnrecoverable, sError), sError)
        Return oClient
    End Function

    <Fact>
    Public Sub TheClientLogsInToTWSAndAnOrderIsAcknowledged()
        Dim colEvents As New List(Of String)
        Dim oClient As IBrokerClient = ConnectedClient(colEvents)
        ' TWS's managed account, loaded with its values.
        Assert.Equal("DU100001", oClient.DefaultAccount.AccountName)
        Assert.Equal(100000.0, oClient.DefaultAccount.CurrentEquity)
        ' TWS's window is looked for to be brought to the front (the stand-in has none).
        oClient.ShowAccountInfo()

        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(StockOrder("IBM", "DU100001", IOrder.enuOrderType.enuLimit, 101.5), sToken, Nothing), sToken)
        Assert.True(PumpUntil(Function() colEvents.Contains("Acknowledged " & sToken)), String.Join(", ", colEvents))
        Dim oOrder As IOrder = oClient.OpenOrderCollection.Order(sToken)
        Assert.Equal(IOrder.enuOrderEvent.enuOrderAcknowleged, oOrder.OrderEvent)
        Assert.Equal(101.5, oOrder.LimitPrice)

        ' Replaced at TWS, the order takes the new limit when TWS reports it.
        Dim sError As String = ""
        Assert.True(oClient.ReplaceOrder(sToken, StockOrder("IBM", "DU100001", IOrder.enuOrderType.enuLimit, 100.25), sError), sError)
        Assert.True(PumpUntil(Function() oOrder.LimitPrice = 100.25))

        ' Cancelled at TWS, it leaves the open orders.
        Assert.True(oClient.CancelOrder(sToken, sError), sError)
        Assert.False(oClient.OpenOrderCollection.ContainsOrder(sToken))
        Assert.Contains("Removed " & sToken, colEvents)
        oClient.Disconnect()
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' TWS reports the account's initial margin requirement in percent: the account keeps it as
    ''' the fraction its other margins are (50 percent is 0.5, as the new account's 0.25).
    ''' </summary>
    <Fact>
    Public Sub TheInitialMarginTWSReportsInPercentIsKeptAsAFraction()
        Dim oClient As IBrokerClient = ConnectedClient(New List(Of String))
        CType(oClient, com.ib.client.EWrapper).updateAccountValue("FullInitMarginReq", "50.00", "USD", "DU100001")
        Assert.True(PumpUntil(Function() oClient.DefaultAccount.Margin <> 0.25))
        Assert.Equal(0.5, oClient.DefaultAccount.Margin)
        oClient.Disconnect()
    End Sub

    <Fact>
    Public Sub AnOrderTWSRejectsLeavesTheOpenOrdersAsRejected()
        Dim colEvents As New List(Of String)
        Dim oClient As IBrokerClient = ConnectedClient(colEvents)
        ' TWS knows no order type for a limit-on-open order: it rejects it (error 201).
        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(StockOrder("IBM", "DU100001", IOrder.enuOrderType.enuLimitOpen, 101.5), sToken, Nothing), sToken)
        Assert.True(PumpUntil(Function() colEvents.Contains("Removed " & sToken)), String.Join(", ", colEvents))
        Assert.False(oClient.OpenOrderCollection.ContainsOrder(sToken))
        oClient.Disconnect()
    End Sub

    <Fact>
    Public Sub WithoutTWSRunningTheConnectFailsForGood()
        moTWS.Kill()
        moTWS.WaitForExit()
        Dim oClient As IBrokerClient = New CIBClient(Nothing, MadeObject(Of IAnalyzeManager).Make(), Utility("IBM"), Nothing, New SyvaNo.CNotificationManager, NewBrokerageDB(), ThreadSynch())
        Dim sError As String = "", bUnrecoverable As Boolean
        Assert.False(oClient.Connect("", "", "", "127.0.0.1", mnPort, 1, "", "", 2, 0, "", "", "SMART", "USD", bUnrecoverable, sError))
        Assert.True(bUnrecoverable)
        Assert.Contains("not running", sError)
    End Sub

End Class
