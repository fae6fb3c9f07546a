' Each test gets a new brokerage folder from NewBrokerageDB and a DalveDexServer on the loopback
' address. The folder's web INI points the DalveDex APIURL at the server's port, and the four
' OAuth keys are saved encrypted under the entry "My DalveDex". Only then is CDalveDexClient made,
' so that Connect, called with empty keys and that entry name, can find both the URL and the keys.
' The server is stopped in each test's Finally block, and its Orders are read to see what actually
' reached the service.
Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTDalveDex110
Imports DalveDexServerStandIn

''' <summary>
''' The DalveDex client as the brokerage engine makes and connects it, with the API keys that
''' Broker Settings saved for the entry, on the DalveDex service's stand-in (named in the web INI).
''' </summary>
Public Class DalveDexClientTests
    ''' <summary>
    ''' The server is built with this account and 100000 cash, so the client's DefaultAccount must
    ''' come back with exactly these values.
    ''' </summary>
    Private Const ACCOUNT As String = "38580744"

    ''' <summary>
    ''' Only the token secret varies: the server always expects "token-secret", so any other value
    ''' saved here makes the service refuse the signature. The server is handed back ByRef so the
    ''' caller can inspect its Orders and stop it.
    ''' </summary>
    Private Shared Function NewClient(ByVal sTokenSecret As String, ByRef oServer As DalveDexServer) As IBrokerClient
        Dim oDB As DAO.Database = NewBrokerageDB()
        ' Port 0 here, but the INI below is written after Start from oServer.Port, so the URL
        ' carries the port the server was given.
        oServer = New DalveDexServer("127.0.0.1", 0, "consumer", "consumer-secret", "token", "token-secret", ACCOUNT, 100000)
        oServer.Start()
        ' NewBrokerageDB makes only the Brokerage and Dlls folders, so the Database folder for
        ' VTWeb.INI is made here.
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.WriteAllText(Path.Combine(msDir, "Database", "VTWeb.INI"), "[DalveDex]" & vbCrLf & "APIURL=http://127.0.0.1:" & oServer.Port & "/v1/" & vbCrLf)
        ' As frmBrokerageSettings.SaveOAuthTokens keeps them.
        Dim oIni As New CIni(CDBUtils.BrokerageDBPath, "DalveDex")
        For Each asKey() As String In {({"ConsumerKey", "consumer"}), ({"ConsumerSecret", "consumer-secret"}), ({"OAuthToken", "token"}), ({"OAuthTokenSecret", sTokenSecret})}
            ' Each value is encrypted with EncryptTripleDES, then Base64-encoded, and stored under
            ' the same entry name that Connect is later given.
            oIni.SaveData("My DalveDex", asKey(0), Convert.ToBase64String(modCommGlobal.EncryptTripleDES(asKey(1))))
        Next
        oIni.Dispose()
        ' Utility("IBM") makes IBM the only symbol GetSymbolInfo resolves.
        Return New CDalveDexClient(Nothing, MadeObject(Of IAnalyzeManager).Make(), Utility("IBM"), Nothing, New SyvaNo.CNotificationManager, oDB, ThreadSynch())
    End Function

    <Fact>
    Public Sub TheClientLogsInAndAnOrderIsAcknowledged()
        Dim oServer As DalveDexServer = Nothing
        Dim oClient As IBrokerClient = NewClient("token-secret", oServer)
        Try
            Dim colEvents As New List(Of String), sHandle As String = ""
            ' The listener records events as "Submitted <number>", "Acknowledged <number>" and so
            ' on, which later asserts look up.
            oClient.AdviseOrderEvents(OrderListener(colEvents), sHandle)
            Dim sError As String = "", bUnrecoverable As Boolean
            ' As CBrokerManager.ConnectToBroker calls it: no keys given, the entry's are read.
            Assert.True(oClient.Connect("", "", "My DalveDex", "127.0.0.1", 7496, 2000, "", "", 30, 1, "", "", "", "", bUnrecoverable, sError), sError)
            Assert.Equal(ACCOUNT, oClient.DefaultAccount.AccountName)
            Assert.Equal(100000.0, oClient.DefaultAccount.CurrentCash)

            ' A limit order without its price is refused before it reaches the service.
            Dim sToken As String = ""
            ' With a limit price of 0, PlaceOrder fails, and the server's empty order list shows
            ' the order was never sent.
            Assert.False(oClient.PlaceOrder(StockOrder("IBM", ACCOUNT, IOrder.enuOrderType.enuLimit, 0), sToken, Nothing))
            Assert.Empty(oServer.Orders)

            ' View > Brokerage: the account's window; Place Order there, a limit buy of 100 IBM at 101.5.
            oClient.ShowOrderInfo()
            ' Single fails the test if no visible account window, or more than one, is open.
            Dim oWindow As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Visible AndAlso f.GetType().Name = "frmBrokerManager")
            Assert.Contains(ACCOUNT, oWindow.Controls.Find("cmbAccount", True).Single().Text)
            ' The order setup window is filled in and confirmed from timer ticks, which run while
            ' the Place Order click is still in progress. The timer is disposed on the first tick
            ' that finds the window, so the form is filled only once.
            Dim oTimer As New Timer With {.Interval = 50}
            AddHandler oTimer.Tick, Sub()
                                        Dim oSetup As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "frmOrderSetup")
                                        If oSetup Is Nothing Then Exit Sub
                                        oTimer.Dispose()
                                        Dim fnCtl = Function(sName As String) oSetup.Controls.Find(sName, True).Single()
                                        fnCtl("txtSymbol").Text = "IBM"
                                        CType(fnCtl("cmbType"), ComboBox).SelectedIndex = CType(fnCtl("cmbType"), ComboBox).FindStringExact("Limit")
                                        fnCtl("txtLimitPrice").Text = "101.5"
                                        fnCtl("txtQuantity").Text = "100"
                                        CType(fnCtl("cmdOk"), Button).PerformClick()
                                    End Sub
            oTimer.Start()
            CType(oWindow.Controls.Find("cmdPlaceOrder", True).Single(), Button).PerformClick()
            ' The click has returned by this line, so the only open order is the one just placed,
            ' and its number becomes the token for the rest of the test.
            sToken = oClient.OpenOrderCollection.Orders(0).OrderNumber
            Assert.Contains("Submitted " & sToken, colEvents)
            ' The service accepts it; the client reads that back.
            Assert.True(PumpUntil(Function() colEvents.Contains("Acknowledged " & sToken)), String.Join(", ", colEvents))
            Dim oOrder As IOrder = oClient.OpenOrderCollection.Order(sToken)
            Assert.Equal(IOrder.enuOrderEvent.enuOrderAcknowleged, oOrder.OrderEvent)
            ' The server keeps each order as its request's key attributes (Typ, Px) plus a status
            ' code.
            Assert.Equal("2", oServer.Orders(sToken).Key.Attribute("Typ").Value)
            Assert.Equal("101.5", oServer.Orders(sToken).Key.Attribute("Px").Value)
            ' Replaced at the service, the order takes the new limit.
            Assert.True(oClient.ReplaceOrder(sToken, StockOrder("IBM", ACCOUNT, IOrder.enuOrderType.enuLimit, 100.25), sError), sError)
            ' The new limit arrives through posted events, so the test pumps until the order shows
            ' it.
            Assert.True(PumpUntil(Function() oOrder.LimitPrice = 100.25))
            Assert.Equal("100.25", oServer.Orders(sToken).Key.Attribute("Px").Value)

            Assert.True(oClient.CancelOrder(sToken, sError), sError)
            Assert.Contains("Removed " & sToken, colEvents)
            Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
            ' Cancelling moves the order from the open collection into the historical one, where
            ' its event is canceled. The server's status "8" is the code that OrderEventFromString
            ' reads as canceled.
            Assert.Equal(IOrder.enuOrderEvent.enuOrderCanceled, oClient.HistOrderCollection.Order(sToken).OrderEvent)
            Assert.Equal("8", oServer.Orders(sToken).Value)
            oClient.Disconnect()
            Assert.False(oClient.Connected)
            ' ErrorLog returns the log's "Error n:" entries, so an empty result means nothing was
            ' logged during the whole exchange.
            Assert.Equal("", ErrorLog())
        Finally
            oServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub KeysTheServiceRefusesEndTheLogin()
        Dim oServer As DalveDexServer = Nothing
        Dim oClient As IBrokerClient = NewClient("stale-secret", oServer)
        Try
            Dim sError As String = "", bUnrecoverable As Boolean
            ' Connect returns False, and because of the refused keys it also sets bUnrecoverable
            ' and passes the service's message through in sError.
            Assert.False(oClient.Connect("", "", "My DalveDex", "", 0, 0, "", "", 30, 1, "", "", "", "", bUnrecoverable, sError))
            Assert.True(bUnrecoverable)
            Assert.Contains("Invalid OAuth signature", sError)
            Assert.False(oClient.Connected)
        Finally
            oServer.Stop()
        End Try
    End Sub

End Class
